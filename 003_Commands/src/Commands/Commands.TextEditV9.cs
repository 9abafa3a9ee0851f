/*
 * Lets the user pick one text object and edits it in a resizable modal dialog whose panel is bound
 * to a view model built over that object. A duplicate of the text geometry is taken before the
 * dialog opens. When the dialog closes, the Closed handler either commits the edited string or
 * discards uncommitted changes. If the modal result is Cancel, the duplicate is put back under the
 * object's id.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;
using System;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class TextEditV9Command : Command
  {
    public override string EnglishName => "TestTextEditV9";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      TextGetObject get = new TextGetObject();
      get.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text to edit", 80));

      Rhino.Input.GetResult getRc = get.Get();
      // Only a successful object pick goes on; a cancel returns Cancel and any other result
      // returns Failure.
      switch (getRc)
      {
        case Rhino.Input.GetResult.Cancel:
          return Result.Cancel;
        case Rhino.Input.GetResult.Object:
          break;
        default:
          return Result.Failure;
      }

      var textObjRef = get.Object(0);
      if (null == textObjRef)
        return Result.Failure;
      // The as-cast gives null when the picked object is not a text object, which ends the command
      // with Failure.
      var textObj = textObjRef.Object() as Rhino.DocObjects.TextObject;
      if (null == textObj)
        return Result.Failure;
      var textEntity = textObj.TextGeometry;
      if (null == textEntity)
        return Result.Failure;

      var objects = new Rhino.DocObjects.TextObject[] { textObj };

      // This copy is taken before the view model is created, so a cancel can restore the pre-edit
      // geometry under the same id.
      var cloneForChange = textObj.TextGeometry.Duplicate() as Rhino.Geometry.TextEntity;
      var id = textObj.Id;

      var vm = new TextV9ViewModel(0, doc, objects, Rhino.UI.ViewModels.Cep.On);
      var panel = new TextV9Panel(true, false, false);
      panel.SetDataContext(vm);

      bool runningOnMac = Rhino.Runtime.HostUtils.RunningOnOSX;
      // Both platform minimums get this padding, giving 327 x 494 off the Mac and 397 x 564 on it.
      int dialogHeightMacPadded = 45;
      var win = new CommandDialog
      {
        Title = Rhino.UI.Localization.LocalizeString("Edit Text", 81),
        MinimumSize = runningOnMac ? new Eto.Drawing.Size(397, 519 + dialogHeightMacPadded) : new Eto.Drawing.Size(327, 449 + dialogHeightMacPadded),
        Resizable = true,
        Content = panel,
        FocusDefaultButtonOnLoad = false
      };


      win.HelpButtonClick += (sender, args) => Rhino.UI.RhinoHelp.Show("commands/text.htm");
      win.Closed += (sender, args) =>
      {
        if (win.Result != Result.Cancel)
        {
          // Blank or whitespace-only text is never committed; the dialog result is set to Cancel
          // and the preview is dropped instead.
          if (string.IsNullOrWhiteSpace(vm.TextString))
          {
            win.Result = Result.Cancel;
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Can't commit an empty string.  Reverting back to original", 1502));
            vm.CancelPreviewAndDiscardUncommittedChanges();
          }
          else
          {
            vm.CommitTextString();
          }
        }
      };

      var res = win.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow);
      if (res == Rhino.Commands.Result.Cancel)
      {
        // Replace swaps the object's geometry back to the copy made before editing.
        doc.Objects.Replace(id, cloneForChange);
        doc.Objects.UnselectAll();
      }
      doc.Views.Redraw();
      return res;
    }
  }
}
