/*
 * Creates an empty text entity on the world XY plane with the current dimension style and lets a
 * modal dialog fill it in. It is added to the document and redrawn only if the dialog succeeds and
 * the text has visible characters.
 */
using AnnotationsUI;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class AnnotationTextCommand : Command
  {
    public override string EnglishName => "TestAnnotationText";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var ds = doc.DimStyles.Current;

      var text_entity = TextEntity.Create(string.Empty, Plane.WorldXY, ds, false, 0, 0);

      var dlg = new AnnotationTextCommandDialog(text_entity);
      var rc = dlg.ShowModal(RhinoEtoApp.MainWindow);
      // Whitespace-only text is discarded, but the dialog's result is still returned.
      if (rc == Result.Success && !string.IsNullOrWhiteSpace(text_entity.PlainText))
      {
        doc.Objects.Add(text_entity);
        doc.Views.Redraw();
      }
      return rc;
    }
  }
}
