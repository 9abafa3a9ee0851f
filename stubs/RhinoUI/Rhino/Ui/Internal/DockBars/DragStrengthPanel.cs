// Stand-in for the host's Drag Strength dock panel (the host registers it itself, see TabPanelDockBars).
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.Ui.Internal.DockBars
{
  [Guid("7E4D1F62-3B0A-4C59-9D8E-2A6F0C5B1E73")]
  public class DragStrengthPanel : Panel
  {
    /// <summary>The panel's id, as the host registers it (its type's Guid).</summary>
    public static System.Guid DockBarId => typeof(DragStrengthPanel).GUID;
    public DragStrengthPanel()
    {
      var strength = new NumericStepper { MinValue = 0.1, MaxValue = 100.0, DecimalPlaces = 1, Value = UnsafeNativeMethods.CRhDragStrength_DragStrength(false, 0.0) };
      strength.ValueChanged += (sender, e) => UnsafeNativeMethods.CRhDragStrength_DragStrength(true, strength.Value);
      Content = new TableLayout { Rows = { new TableRow(new Label { Text = "Drag strength" }, strength), null } };
    }
  }
}
