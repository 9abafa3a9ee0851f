/*
 * Edits the string of one picked text object in a modal dialog bound to a TextV9ViewModel. A
 * duplicate of the text geometry is kept along with the object's id. When the dialog closes, its
 * handler either commits the new string or discards the preview, and an empty string is treated as
 * a cancel. After a cancel the backup replaces the object, the selection is cleared, and the views
 * are redrawn in every case.
 */
using Commands.UI;
using Commands.ViewModels;
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;
using System;

namespace Commands.Commands
{
  public class RTextEditCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("RTextEdit");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return RunCommandV9(doc, mode);
    }

    Result RunCommandV9(RhinoDoc doc, RunMode mode)
    {
      // make a copy and backup the text entity
      var go = new TextGetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Text to edit", 80));
      var result = go.Get();
      // Cancel from the picker ends the command as Cancel, and any other result that is not an
      // object is Failure.
      if (result == GetResult.Cancel)
        return Result.Cancel;
      if (result != GetResult.Object)
        return Result.Failure;
      var objref = go.Object(0);
      if (objref == null)
        return Result.Failure;
      var textobject = objref.Object() as TextObject;
      if (textobject == null)
        return Result.Failure;
      var te = textobject.TextGeometry;
      if (te == null)
        return Result.Failure;

      var textObjects = new[] { textobject };
      // The duplicate is taken before the dialog opens because the view model can preview edits on
      // the object; this copy is what gets restored on cancel.
      var backup = textobject.TextGeometry.Duplicate() as Rhino.Geometry.TextEntity;
      var guid = textobject.Id;

      // the run dialog
      var vm = new TextV9ViewModel(0, doc, textObjects, Cep.None);
      var panel = new TextV9Panel(hasTextStringBox: true, hasHeightBox: false, hasAligmentButtons: false);
      panel.SetDataContext(vm);

      var editDialog = new CommandDialog()
      {
        Title = Localization.LocalizeString("Edit Text", 81),
        Content = panel,
        FocusDefaultButtonOnLoad = false,
      };
      panel.SizeDialogToContent(editDialog);

      editDialog.HelpButtonClick += (sender, args) => RhinoHelp.Show("commands/text.htm");

      // The commit or discard is decided in this handler, which runs when the dialog closes and so
      // before ShowModal returns below.
      editDialog.Closed += (sender, args) =>
      {
        if (editDialog.Result == Result.Cancel)
        {
          vm.CancelPreviewAndDiscardUncommittedChanges();
          return;
        }
        // Text that is empty or only whitespace is rejected. The result is switched to Cancel so
        // the backup is put back just as it would be after a cancelled dialog.
        if (vm.TextStringIsNullOrWhiteSpace)
        {
          var str = Localization.LocalizeString("Can't commit an empty string.  Reverting back to original", 1502);
          RhinoApp.WriteLine(str);
          editDialog.Result = Result.Cancel;
          vm.CancelPreviewAndDiscardUncommittedChanges();
        }
        else
          vm.CommitTextString();
      };

      var rc = editDialog.ShowModal(RhinoEtoApp.MainWindow);

      if (rc == Result.Cancel)
      {
        // swap original for backup
        doc.Objects.Replace(guid, backup);
        doc.Objects.UnselectAll();
      }

      // The redraw runs on every outcome, so the view shows either the committed text or the
      // restored text.
      doc.Views.Redraw();
      return rc;
    }

    Result RunCommandLegacy(RhinoDoc doc, RunMode mode)
    {
      // make a copy and backup the text entity
      var go = new TextGetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Text to edit", 80));
      var rc = go.Get();
      if (rc == GetResult.Cancel)
        return Result.Cancel;
      if (rc != GetResult.Object)
        return Result.Failure;
      var objref = go.Object(0);
      if (objref == null)
        return Result.Failure;
      var textobject = objref.Object() as TextObject;
      if (textobject == null)
        return Result.Failure;
      var te = textobject.TextGeometry;
      if (te == null)
        return Result.Failure;

      var textObjects = new[] { textobject };
      var backup = textobject.TextGeometry.Duplicate() as TextEntity;
      var guid = textobject.Id;

      // the run dialog
      var vm = new RTextViewModel(0, doc, textObjects, Cep.None);
      var panel = new RTextPanel(true, false, false);
      panel.SetDataContext(vm);

      var extraHeight = 45;
      var editDialog = new CommandDialog()
      {
        Title = Localization.LocalizeString("Edit Text", 81),
        MinimumSize = HostUtils.RunningOnOSX ? new Size(397, 519 + extraHeight) : new Size(327, 449 + extraHeight),
        Resizable = true,
        Content = panel,
        FocusDefaultButtonOnLoad = false,
      };
      editDialog.HelpButtonClick += (sender, args) => RhinoHelp.Show("commands/text.htm");
      editDialog.Closed += (sender, args) =>
      {
        if (editDialog.Result == Result.Cancel)
          return;
        if (string.IsNullOrWhiteSpace(vm.TextString))
        {
          var str = Localization.LocalizeString("Can't commit an empty string.  Reverting back to original", 1502);
          RhinoApp.WriteLine(str);
          editDialog.Result = Result.Cancel;
          vm.CancelPreviewAndDiscardUncommittedChanges();
        }
        else
          vm.CommitTextString();
      };

      var action = editDialog.ShowModal(RhinoEtoApp.MainWindow);

      if (action == Result.Cancel)
      {
        // swap original for backup
        doc.Objects.Replace(guid, backup);
        doc.Objects.UnselectAll();
      }

      doc.Views.Redraw();
      return action;
    }
  }
}
