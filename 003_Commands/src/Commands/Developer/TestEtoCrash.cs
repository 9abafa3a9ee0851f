/*
 * Shows a modal dialog, owned by Rhino's main window, that holds a single button. Clicking the
 * button calls UnsafeNativeMethods.ForObviousReasonsBeVeryCareful_Crash with a zero code and a
 * null pointer. RunCommand blocks in ShowModal until the dialog closes and then returns success.
 */
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using System;
using Eto.Drawing;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestEtoCrash : Rhino.Commands.Command
  {
    public override string EnglishName => "TestEtoCrash";

    class TestForm : Dialog
    {
      Button m_button;
      public TestForm()
      {
        m_button = new Button(MyOnClick);
        m_button.Text = "Do Not Press This Button";
        Padding = new Eto.Drawing.Padding(5);
        Content = m_button;
      }
      public void MyOnClick(object sender, EventArgs e)
      {
        UnsafeNativeMethods.ForObviousReasonsBeVeryCareful_Crash(0, IntPtr.Zero);
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      TestForm form = new TestForm();
      form.ShowModal(RhinoEtoApp.MainWindow);
      return Result.Success;
    }
  }
}
