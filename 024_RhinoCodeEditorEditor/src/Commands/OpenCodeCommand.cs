/*
 * Opens a script into the editor: Execute(Uri) sets the path as the command's arguments for one
 * run through the base Execute, and ExecuteWith uses them, or asks with a file dialog when none
 * are set. Open errors are logged and shown in the editor rather than thrown.
 */
using System;
using Eto.Forms;
using Rhino.Runtime.Code;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Opens a script file: the one given, or the one picked in a file dialog.
/// </summary>
[Attributes.CommandId("editor.openCode", null, Keys.Application | Keys.O)]
internal sealed class OpenCodeCommand : WithInitCommand, ICommandWithArgs<OpenCodeCommand.OpenArgs>
{
  public readonly struct OpenArgs(Uri uri)
  {
    public Uri Uri { get; } = uri;
  }

  OpenArgs? ICommandWithArgs<OpenArgs>.Arguments { get; set; }

  public void Execute(Uri uri)
  {
    // Disposing the provider clears the arguments even when the run throws, so a later plain
    // Execute shows the dialog.
    using (new ArgsProvider<OpenArgs>(this, new OpenArgs(uri)))
      Execute();
  }

  public OpenCodeCommand()
  {
    Title = Localization.LocalizeString("Open", 604);
    Description = Localization.LocalizeString("Open a script file", 605);
  }

  public override void ExecuteWith(RCE rce)
  {
    var uri = ((ICommandWithArgs<OpenArgs>)this).Arguments?.Uri;
    if (uri is null)
    {
      using var dialog = new OpenFileDialog { Title = Title };
      dialog.Filters.Add(new FileFilter(Localization.LocalizeString("Scripts", 606), ".cs", ".csx", ".vb", ".py"));
      dialog.Filters.Add(new FileFilter(Localization.LocalizeString("All files", 607), ".*"));
      if (dialog.ShowDialog(rce.Window) != DialogResult.Ok || string.IsNullOrEmpty(dialog.FileName))
        return;
      // The full path makes the name absolute, as the Uri constructor needs.
      uri = new Uri(System.IO.Path.GetFullPath(dialog.FileName));
    }

    try
    {
      rce.OpenCode(uri);
    }
    catch (Exception ex)
    {
      RhinoCode.Logger.Error($"Error opening code {uri} | {ex}");
      rce.NotifyError(string.Format(Localization.LocalizeString("Error opening script | {0}", 608), ex.Message));
    }
  }
}
