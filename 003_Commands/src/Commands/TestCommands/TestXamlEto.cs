/*
 * Adds a point to the document. The point comes from a XAML-defined Eto dialog when the command
 * runs interactively, and from a command-line point prompt when it is scripted. Both paths write
 * into the same ExampleEtoViewModel, and only a Success result leads to the point being added.
 */
using System;
using Eto.Forms;
using Eto.Serialization.Xaml;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestXamlEtoCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestXamlEto";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var viewModel = new ExampleEtoViewModel();

      Result result;
      if (mode == RunMode.Interactive)
      {
        // show the Eto dialog
        var form = new TestXamlEto();
        form.DataContext = viewModel;
        result = form.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      }
      else
      {
        // ask for a point on the command line
        result = RhinoGet.GetPoint("Pick a point", false, out Point3d pt);
        if (result == Result.Success)
          viewModel.Point = pt;
      }

      if (result != Result.Success)
        return result;

        //Eto part of the dialog is done here so add the point to the document
        if (Guid.Empty == doc.Objects.AddPoint(viewModel.Point))
        return Result.Failure;
      doc.Views.Redraw();
      return Result.Success;
    }
  }
  
  public class TestXamlEto : Dialog<Result>
  {
    public TestXamlEto()
    {
      // Builds the dialog's controls from the XAML markup for this type.
      XamlReader.Load(this);
      // Defaults to Cancel, so closing the window without pressing a button reports Cancel to the
      // command.
      Result = Result.Cancel;
    }

    protected void DefaultButton_Click(object sender, EventArgs e)
    {
      // Ends the dialog with Success, which ShowSemiModal returns so that the command goes on to
      // add the point.
      Close(Result.Success);
    }

    protected void AbortButton_Click(object sender, EventArgs e)
    {
      Close(Result.Cancel);
    }
  }
}
