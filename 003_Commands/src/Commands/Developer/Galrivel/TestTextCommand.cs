/*
 * Hidden command TestTextString: the user picks an annotation, which is shown in a modal dialog
 * whose TestTextStringPanel is bound to a TestTextStringVM for that object.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using System;

namespace Commands.Commands.Developer.Galrivel
{
  [CommandStyle(Style.Hidden)]
  public class TestTextCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestTextString";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt("Pick annotation");
      if (go.Get() != GetResult.Object)
        return Result.Failure;
      var objref = go.Object(0);
      // A non-annotation pick returns Failure before the view model is built.
      if (!(objref.Object() is AnnotationObjectBase annotation))
        return Result.Failure;

      TestTextStringPanel panel = new TestTextStringPanel(new TestTextStringVM(doc, objref));
      CommandDialog dlg = new CommandDialog
      {
        Title = "Text String",
        Content = panel,
        MinimumSize = new Eto.Drawing.Size(400, 300),
        ShowHelpButton = false,
        DefaultButton = { Text = "Close" },
        AbortButton = { Visible = false }
      };
      // The abort button is hidden, so Close is the only way out, and the dialog's result becomes
      // the command's result.
      return dlg.ShowModal(RhinoEtoApp.MainWindow);
    }
  }
}
