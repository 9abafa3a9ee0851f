/*
 * Hidden command that lets the user pick a color twice in a row: first with Rhino's standard color
 * dialog, then with an Eto-based RhinoColorDialog that starts from that result. The choice is kept
 * in a static field between runs. Its constructor also registers a panel type with the plug-in.
 */
using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestJalvetia : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestJalvetia"; }
    }

    /// <summary>
    /// Static, so each run starts from the last color chosen; the initial value is opaque blue.
    /// </summary>
    static Color _selectedColor = new Color(Colors.Blue, 1.0f);
    public TestJalvetia()
    {
      Panels.RegisterPanel(PlugIn, typeof(TestJalvetiaPanel), "Test Jalvetia Panel", null);
    }


    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Converted through ARGB because the standard dialog takes a System.Drawing color, while the
      // field holds an Eto color.
      System.Drawing.Color color = System.Drawing.Color.FromArgb(_selectedColor.ToArgb());
      if( Dialogs.ShowColorDialog(ref color) )
      {
        _selectedColor = color.ToEto();
      }

      RhinoColorDialog dlg = new RhinoColorDialog {Color = _selectedColor, ColorList = ColorList.Default};
      if (dlg.ShowModal() )
      {
        // select color
        _selectedColor = dlg.Color;
        RhinoApp.WriteLine($"Selected Color: {dlg.Color}");
      }
      return Result.Success;
    }    
  }
}
