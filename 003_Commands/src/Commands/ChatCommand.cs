/*
 * Keeps at most one floating chat window, owned by the main Rhino window. ShowChatForm creates and
 * shows the form only when none exists. The Closed handler disposes the form and clears the
 * reference, so a later call builds a fresh one. RunCommand itself returns success without opening
 * the form.
 */
using System;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.DialogPanels;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class ChatCommand : Command
  {
    ChatForm Form { get; set; }

    public ChatCommand()
    {
      // Stores the most recently constructed instance in Instance for static access.
      Instance = this;
    }

    public static ChatCommand Instance { get; private set; }

    protected override string CommandContextHelpUrl
    {
      get
      {
        if (CommandHelpPanel.Instance is CommandHelpPanel panel)
        {
          string help_url = ""; // CommandHelpPanel will fill in this value
          panel.CommandHelpUrl("Information/Welcome_to_Rhinoceros.htm", ref help_url, true, out bool _);
          return help_url;
        }
        return null;
      }
    }

    public override string EnglishName => LOC.COMMANDNAME("TestChat");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return Result.Success;
    }

    protected void ShowChatForm()
    {
      // The guard stops repeated calls from opening a second window.
      if (Form == null)
      {
        Form = new ChatForm();
        Form.Owner = RhinoEtoApp.MainWindow;
        Form.Closed += OnFormClosed;
        Form.Show();
      }
    }

    protected void CloseChatForm()
    {
      Form?.Close();
    }

    private void OnFormClosed(object sender, EventArgs args)
    {
      // Clearing Form after disposal lets ShowChatForm create a new form next time, and
      // CloseChatForm's null-conditional then skips a form that is already gone.
      Form.Dispose();
      Form = null;
    }
  }
}
