/*
 * Lets the user edit one already-selected text annotation in a modal dialog. If the dialog
 * succeeds and the text is not blank, the edited geometry is committed back to its object and the
 * views are redrawn.
 */
using System.Linq;
using AnnotationsUI;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class AnnotationTextEditCommand : Command
  {
    public override string EnglishName
    {
      get { return "TestAnnotationTextEdit"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Reads the current selection without prompting and keeps only text entities, so other
      // selected objects are ignored. This means the count check below counts text annotations
      // only.
      var objects = doc.Objects.GetSelectedObjects(false, false)
        .Where(o => o.Geometry is TextEntity)
        .ToList();

      if (objects.Count != 1)
      {
        RhinoApp.WriteLine("Select exactly one text annotation before running the command");
        return Result.Cancel;
      }

      var rh_obj = objects.First();
      var text_obj = rh_obj.Geometry as TextEntity;
      // The dialog is given text_obj itself, and its PlainText is read afterwards, so the edit is
      // made on that geometry before CommitChanges.
      var rc = new AnnotationTextCommandDialog(text_obj).ShowModal(RhinoEtoApp.MainWindow);

      // Commits only on success with non-blank text, so a cancelled dialog or blank text leaves
      // the document object as it was.
      if (rc == Result.Success && !string.IsNullOrWhiteSpace(text_obj.PlainText))
      {
        rh_obj.CommitChanges();
        doc.Views.Redraw();
      }

      return rc;
    }
  }
}
