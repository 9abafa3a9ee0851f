// Stand-in for the host's modal command dialog: an Eto dialog with OK/Cancel (and Help) buttons
// whose result is a command result; Cancel unless the buttons set it.
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Commands;

namespace Rhino.UI.Forms
{
  public class CommandDialog : Dialog<Result>
  {
    readonly Button m_ok, m_cancel, m_help;
    public CommandDialog()
    {
      Result = Result.Cancel;
      m_ok = new Button { Text = "OK" };
      m_cancel = new Button { Text = "Cancel" };
      m_help = new Button { Text = "Help" };
      m_ok.Click += (s, e) => { if (DataContext is ViewModel vm && !vm.OkToClose(this)) return; Result = Result.Success; Close(Result); };
      m_cancel.Click += (s, e) => { Result = Result.Cancel; Close(Result); };
      m_help.Click += (s, e) => HelpButtonClick?.Invoke(this, EventArgs.Empty);
      DefaultButton = m_ok;
      AbortButton = m_cancel;
      // The buttons belong to the dialog, so bindings on them see its data context.
      PositiveButtons.Add(m_ok);
      NegativeButtons.Add(m_cancel);
    }
    /// <summary>Which of the dialog's buttons show.</summary>
    [Flags]
    public enum ShowButtons { None = 0, OK = 1, Cancel = 2, OkCancel = OK | Cancel, Close = 4, Single = 8 }
    public ShowButtons Buttons { get; set; } = ShowButtons.OkCancel;
    /// <summary>Extra controls shown beside the dialog buttons.</summary>
    public Control ButtonOptions { get; set; }
    /// <summary>Whether the dialog keeps its place between showings (the stand-in shows no window).</summary>
    public bool SavePosition { get; set; }
    /// <summary>The type whose name keys the dialog's saved position.</summary>
    public System.Type PositionType { get; private set; }
    public void SetPositionType(System.Type type) { PositionType = type; }
    public bool ShowHelpButton { get; set; }
    public bool FocusDefaultButtonOnLoad { get; set; } = true;
    /// <summary>Whether bindings write to the view model when Apply is pressed (the stand-in binds directly).</summary>
    public bool UpdateSourceOnApply { get; set; }
    public event EventHandler HelpButtonClick;
    public Button OkButton => m_ok;
    public Button CancelButton => m_cancel;
    public Button HelpButton => m_help;
    public void SetDialogResult(Result result) { Result = result; }
  }
}
