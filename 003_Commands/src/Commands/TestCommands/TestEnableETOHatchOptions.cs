/*
 * Lets the user turn the stored EnableETOHatches setting on or off from a single toggle prompt.
 * The static ShowEtoHatches flag is read from that setting only in the constructor, so it does not
 * follow changes made later in the session.
 */
using Rhino;
using Rhino.UI;


namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestEnableETOHatchOptions : Rhino.Commands.Command
  {
    public static bool ShowEtoHatches;
    private static TestEnableETOHatchOptions _instance;
    public TestEnableETOHatchOptions()
    {
      _instance = this;
      ShowEtoHatches = GetEtoHatchesVisibleState();
    }

    public static TestEnableETOHatchOptions Instance => _instance;

    public override string EnglishName => "TestEnableETOHatchOptions";

    public bool GetEtoHatchesVisibleState()
    {
      return Settings.GetBool("EnableETOHatches", false);
    }

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // The toggle starts from the stored value, with false when nothing is stored.
      var toggle = new Rhino.Input.Custom.OptionToggle(Settings.GetBool("EnableETOHatches", false), "No", "Yes");

      var go = new Rhino.Input.Custom.GetOption();
      go.SetCommandPrompt("Enable ETO Hatches Options panel? (Requires Restart)");
      go.AddOptionToggle("Enable", ref toggle);

      // Any result other than a click on the toggle, such as a cancel, leaves the setting
      // unchanged.
      go.Get();
      if (go.Result() != Rhino.Input.GetResult.Option)
        return Rhino.Commands.Result.Cancel;

      Settings.SetBool("EnableETOHatches", toggle.CurrentValue);

      return Rhino.Commands.Result.Success;
    }
  }
}
