using System;
using System.Windows.Input;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;
using Rhino.UI.Controls;

/*
This sample command demonstrates using the Eto.Forms UI toolkit to make a
dialog where you can enter the coordinates of a point, or pick one on screen,
along with MVVM-style data binding. The point is then added to the document.
It also demonstrates the Rhino.UI view model helper classes.
*/

namespace Commands.Commands.TestCommands
{
  // We use the CommandStyle so that the command is hidden.
  [CommandStyle(Style.Hidden)]
  public class TestExampleEto : Rhino.Commands.Command
  {
    public override string EnglishName => "TestExampleEto";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Create the view model for binding in the dialog/form
      var vm = new ExampleEtoViewModel();

      Result rc;
      if (mode == RunMode.Interactive)
      {
        // Interactive, show the Eto dialog.
        var form = new ExampleEtoForm { DataContext = vm };
        // The dialog's result starts as Cancel, so closing it any way other than OK leaves rc
        // unsuccessful and nothing is added.
        rc = form.ShowSemiModal(doc, RhinoEtoApp.MainWindow);

        // After calling ShowSemiModal the view model is populated with the
        // values from the UI.
      }
      else
      {
        // Not interactive, scripted.
        rc = RhinoGet.GetPoint("Pick a point", false, out Point3d pt);
        if (rc == Result.Success)
          vm.Point = pt;
      }

      // Covers both paths: a cancelled dialog or an aborted scripted pick returns here with the
      // view model still at the origin.
      if (rc != Result.Success)
        return rc;

      // AddPoint returns Guid.Empty when the object could not be added, so that case is reported
      // as a failure and the view is not redrawn.
      if (Guid.Empty == doc.Objects.AddPoint(vm.Point))
        return Result.Failure;

      doc.Views.Redraw();
      return Result.Success;
    }
  }

  // Eto dialog that will be shown
  internal class ExampleEtoForm : Dialog<Result>
  {
    public ExampleEtoForm()
    {
      Title = "Eto Example";
      Resizable = true;

      // Cancel is the default so that closing the window without either button counts as a cancel.
      Result = Result.Cancel;

      // Create a stepper for each point value
      NumericStepper xStepper = new NumericStepper
      {
        DecimalPlaces = 5,
        Increment = 0.1
      };
      // Binds to the view model set as DataContext by the caller; with no view model the stepper
      // stays unbound.
      xStepper.ValueBinding.BindDataContext<ExampleEtoViewModel>(m => m.X);

      NumericStepper yStepper = new NumericStepper
      {
        DecimalPlaces = 5,
        Increment = 0.1
      };
      yStepper.ValueBinding.BindDataContext<ExampleEtoViewModel>(m => m.Y);

      NumericStepper zStepper = new NumericStepper
      {
        DecimalPlaces = 5,
        Increment = 0.1
      };
      zStepper.ValueBinding.BindDataContext<ExampleEtoViewModel>(m => m.Z);

      // Bind the command that opens the point picker to a button.
      Button pickButton = new Button
      {
        Text = "Pick Point >>"
      };
      pickButton.BindDataContext(c => c.Command, (ExampleEtoViewModel m) => m.PickPointCommand);

      // Create a PropertyLayout panel. This provides a nice interface for a
      // set of label/controls pairs.
      PropertyLayout layout = new PropertyLayout
      {
        Spacing = new Size(5, 5),
      };

      layout.AddPropertyRow("X:", xStepper);
      layout.AddPropertyRow("Y:", yStepper);
      layout.AddPropertyRow("Z:", zStepper);
      // A null label leaves the label column empty so the button lines up under the fields.
      layout.AddPropertyRow(null, pickButton);

      // Set up the Default/Abort buttons of the dialog. Note that you also need to close the dialog.
      DefaultButton = new Button { Text = "OK" };
      // Assigning DefaultButton alone does not close the dialog; Close must pass the result
      // explicitly.
      DefaultButton.Click += (sender, e) => Close(Result.Success);

      AbortButton = new Button { Text = "C&ancel" };
      AbortButton.Click += (sender, e) => Close(Result.Cancel);

      // Create our own line for the default and abort buttons.
      var buttonsLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Spacing = 5,
        Items = { null, DefaultButton, AbortButton }
      };

      // Overall layout of the dialog
      Content = new StackLayout
      {
        Padding = new Padding(10),
        Spacing = 5,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = { layout, null, buttonsLayout }
      };
    }
  }

  // View model.
  internal class ExampleEtoViewModel : ViewModel
  {
    // Data store for the point represented by the view model
    Point3d m_point = Point3d.Origin;

    // Create the sub commands (or could be passed in via constructor)
    public ExampleEtoViewModel()
    {
      PickPointCommand = new RelayCommand<object>(obj =>
      {
        // On a cancelled or failed pick the current point is kept unchanged, so the fields keep
        // whatever was typed.
        if (RhinoGet.GetPoint("Location for new point", false, out Point3d pt) != Result.Success)
          return;

        Point = pt;
      });
    }

    // Command for opening point picker
    public ICommand PickPointCommand { get; }

    // Pair of get and setter for X property which will raise the property
    // changed event.
    public double X
    {
      get { return m_point.X; }
      // Setting one coordinate rewrites only that component of m_point in place; the other two
      // keep their values.
      set { SetPropertyX(value, ref m_point); }
    }

    // Pair of get and setter for Y property which will raise the property
    // changed event.
    public double Y
    {
      get { return m_point.Y; }
      set { SetPropertyY(value, ref m_point); }
    }

    // Pair of get and setter for Z property which will raise the property
    // changed event.
    public double Z
    {
      get { return m_point.Z; }
      set { SetPropertyZ(value, ref m_point); }
    }

    // Convenience getter/setter for the point represented by the view model
    public Point3d Point
    {
      get { return m_point; }
      set
      {
        // X, Y and Z read from m_point, so bound steppers only refresh if a change is raised for
        // each of them as well as for Point itself.
        SetProperty(value, ref m_point);
        RaisePropertyChanged("X");
        RaisePropertyChanged("Y");
        RaisePropertyChanged("Z");
      }
    }
  }
}
