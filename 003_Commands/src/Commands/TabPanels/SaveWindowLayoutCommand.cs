/*
 * Saves the current window arrangement under a name, either creating a new layout or overwriting
 * an existing one. Interactive runs show a dialog filled with a unique name. Its Closing handler
 * checks the entry and either keeps the dialog open with a suggested replacement or lets it close,
 * storing the checked name in a local captured by RunCommand. Scripted runs prompt on the command
 * line instead. Both paths end in CreateWindowLayout, which refuses default names and either
 * rewrites an existing layout or creates a new one.
 */
namespace Commands.Commands.TabPanels;

using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.Internal.TabPanels;
using System;

/// <summary>
/// Command that saves the current window layout.
/// </summary>
public class SaveWindowLayoutCommand : Rhino.Commands.Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    get { return LOC.COMMANDNAME(nameof(SaveWindowLayoutCommand)); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    // Scripted runs skip the dialog entirely and use the command-line prompt.
    if (mode == RunMode.Scripted)
      return RunCommandScripted(doc);

    string name = WindowLayouts.GetUniqueName();

    TextBox text = new()
    { 
      Text = name,
      AutoSelectMode = AutoSelectMode.Always
    };

    CommandDialog dialog = new() 
    { 
      Title = Localization.LocalizeString("Save Window Layout", 2407),
      Resizable = true,
      MinimumSize = new Size(400, 130),
      Content = new RhinoDialogTableLayout(createDefaultRows: false) 
      { 
        Rows = { RhinoLayout.LabelRow(Localization.LocalizeString("Window layout name", 2603), text, true), null }
      }
    };

    // Focus and selection are set once the dialog is shown, so typing replaces the suggested name.
    dialog.Shown += (s, e) =>
    {
      text.Focus();
      text.SelectAll();
    };

    dialog.Closing += (s, e) =>
    {
      // Checks run only when the dialog is closing with Success; cancelling closes it without any
      // checks.
      if (s is CommandDialog dlg && dlg.Result == Result.Success)
      {
        // The trimmed text is written to the captured name, which RunCommand reads after ShowModal
        // returns.
        name = text.Text.Trim();
        if (string.IsNullOrWhiteSpace(name))
        {
          string message = 
            Localization.LocalizeString("Window layout name cannot be blank", dialog, 2409);

          // Choosing Cancel on the warning closes the whole dialog with Cancel. Choosing OK
          // refills a fresh unique name and sets e.Cancel so the dialog stays open.
          if (MessageBox.Show(dlg, message, dialog.Title, MessageBoxButtons.OKCancel, 
            MessageBoxType.Warning, MessageBoxDefaultButton.Default) == DialogResult.Cancel)
          {
            dlg.Result = Result.Cancel;
            return;
          }

          text.Text = WindowLayouts.GetUniqueName();
          text.Focus();
          text.SelectAll();

          e.Cancel = true;
          return;
        }

        if (WindowLayouts.IsDefaultName(name: name))
        {
          string message = string.Format(
            Localization.LocalizeString("Window layout \"{0}\" is a default layout.\nPlease specify a different window layout name.", dialog, 2410), name);

          if (MessageBox.Show(dlg, message, dialog.Title, MessageBoxButtons.OKCancel,
            MessageBoxType.Warning, MessageBoxDefaultButton.Default) == DialogResult.Cancel)
          {
            dlg.Result = Result.Cancel;
            return;
          }

          // Here the suggestion is built from the rejected name, unlike the blank case, which uses
          // the overload with no argument.
          text.Text = WindowLayouts.GetUniqueName(name);
          text.Focus();
          text.SelectAll();

          e.Cancel = true;
          return;
        }

        // An existing name asks whether to overwrite it. Yes closes with Success, so the layout is
        // updated; No suggests another name and keeps the dialog open.
        if (WindowLayouts.NameInUse(name: name))
        {
          string message = string.Format(
            Localization.LocalizeString("Window layout \"{0}\" already exists.\nDo you want to update it using the current layout?", dialog, 2411), name);

          if (MessageBox.Show(dlg, message, dialog.Title, MessageBoxButtons.YesNo,
            MessageBoxType.Question, MessageBoxDefaultButton.Default) == DialogResult.Yes)
          {
            dlg.Result = Result.Success;
            return;
          }

          text.Text = WindowLayouts.GetUniqueName(name);
          text.Focus();
          text.SelectAll();

          e.Cancel = true;
        }
      }
    };

    Result result = dialog.ShowModal(RhinoEtoApp.MainWindow);
    // quiet is true here, so a default-name rejection is not echoed to the command line.
    if (result == Result.Success && !string.IsNullOrWhiteSpace(name))
      result = CreateWindowLayout(doc, name, true);

    return result;
  }

  private Result RunCommandScripted(RhinoDoc doc)
  {
    // The unique name is offered as the default, so pressing Enter accepts it.
    string name = WindowLayouts.GetUniqueName();
    GetString getString = new();
    getString.SetCommandPrompt(Localization.LocalizeString("Save window layout name", 2412));
    getString.SetDefaultString(name);
    getString.Get();

    if (getString.CommandResult() != Result.Success)
      return getString.CommandResult();

    name = getString.StringResult().Trim();

    // An entry that is blank after trimming returns Nothing and creates no layout.
    if (string.IsNullOrEmpty(name))
      return Result.Nothing;

    return CreateWindowLayout(doc: doc, name: name, quiet: false);
  }

  /// <summary>
  /// Returns Nothing for an empty or default name and Success when an existing layout is rewritten
  /// or a new one is created. Failure comes back when either step fails, and quiet only hides the
  /// default-name message.
  /// </summary>
  private Result CreateWindowLayout(RhinoDoc doc, string? name, bool quiet)
  {
    if (string.IsNullOrEmpty(name))
      return Result.Nothing;

    if (WindowLayouts.IsDefaultName(name: name))
    {
      if (!quiet)
        RhinoApp.WriteLine(Localization.LocalizeString("Window layout \"{0}\" is a default layout.", 2578), name);
      return Result.Nothing;
    }

    if (WindowLayouts.NameInUse(name: name))
    {
      // FromName can still give null after NameInUse returns true, and that case is treated as
      // Failure.
      WindowLayout? wl = WindowLayouts.FromName(name);
      if (wl is not null && wl.WriteCurrentLayout(doc))
        return Result.Success;
      return Result.Failure;
    }
    else
    {
      WindowLayout? wl = WindowLayouts.Create(doc, name);
      if (wl is null)
        return Result.Failure;
    }

    return Result.Success;
  }
}
