/*
 * Holds editable copies of the seven Alerter settings for the options page. Each backing field is
 * initialised from AlerterCommand.Instance when the view model is constructed, so later changes to
 * the command are not seen. Setters go through SetProperty so bound controls stay in step.
 * ApplyChanges writes every field back to the command in one pass.
 */
using Rhino;
using Rhino.UI;

namespace Commands.Commands.Alerter
{
  public class AlerterViewModel : ViewModel
  {
    /// <summary>
    /// Field initialisers run once at construction, so this is a snapshot, not a live link to the
    /// command.
    /// </summary>
    private bool _enabled = AlerterCommand.Instance.Enabled;
    public bool Enabled
    {
      get => _enabled;
      set => SetProperty(value, ref _enabled);
    }

    private int _alerter_time = AlerterCommand.Instance.AlerterTime;
    public int Time
    {
      get => _alerter_time;
      set => SetProperty(value, ref _alerter_time);
    }

    private bool _play_sound = AlerterCommand.Instance.PlaySound;
    public bool PlaySound
    {
      get => _play_sound;
      set => SetProperty(value, ref _play_sound);
    }

    private string _sound_file = AlerterCommand.Instance.SoundFileName;
    public string SoundFileName
    {
      get => _sound_file;
      set => SetProperty(value, ref _sound_file);
    }

    private bool _run_commands = AlerterCommand.Instance.RunCommands;
    public bool RunCommands
    {
      get => _run_commands;
      set => SetProperty(value, ref _run_commands);
    }

    public void GetFileName()
    {
      var open = new OpenFileDialog();
      open.Filter = LOC.STR("Sounds (*.wav)|*.wav");
      open.DefaultExt = ".wav";
      // The dialog opens with the current file preselected; if it is dismissed, SoundFileName
      // keeps its old value.
      open.FileName = SoundFileName;
      if (open.ShowOpenDialog())
      {
        SoundFileName = open.FileName;
      }
    }

    private string _command_list = AlerterCommand.Instance.CommandList;
    public string CommandList
    {
      get => _command_list;
      set => SetProperty(value, ref _command_list);
    }

    private string _run_command_list = AlerterCommand.Instance.RunCommandList;
    public string RunCommandList
    {
      get => _run_command_list;
      set => SetProperty(value, ref _run_command_list);
    }

    public void ApplyChanges()
    {
      // The backing fields are written directly, so nothing here raises change notifications.
      AlerterCommand.Instance.Enabled = _enabled;
      AlerterCommand.Instance.AlerterTime = _alerter_time;
      AlerterCommand.Instance.PlaySound = _play_sound;
      AlerterCommand.Instance.SoundFileName = _sound_file;
      AlerterCommand.Instance.RunCommands = _run_commands;
      AlerterCommand.Instance.CommandList = _command_list;
      AlerterCommand.Instance.RunCommandList = _run_command_list;
    }
  }

}
