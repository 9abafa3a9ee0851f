// Stand-in for the host's standard layout metrics and small control factories.
using Eto.Drawing;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public static class RhinoLayout
  {
    public enum SpacingType { None, Tiny, Small, Default, Standard, Medium, Large, Big, Narrow, Cards, ControlGroup, Controls, Dialog, LabelToControl, WindowMargin, WizardFormButtons }
    [System.Flags]
    public enum PaddingType { None = 0, Tiny = 1, ExtraSmall = 2, Small = 4, Default = 8, Normal = 16, Medium = 32, Large = 64, Dialog = 128, DefaultDialog = 256, Document = 512, Header = 1024, Indent = 2048, IndentLeft = 4096, Left = 8192, Right = 16384, MedInset = 32768, Narrow = 65536, Tab = 131072, ThreeXThree = 262144 }
    public enum WidthControlType { Small, Medium, Large }

    static int Amount(SpacingType type)
    {
      switch (type)
      {
        case SpacingType.None: return 0;
        case SpacingType.Tiny: return 2;
        case SpacingType.Small: case SpacingType.Narrow: case SpacingType.LabelToControl: return 4;
        case SpacingType.Large: case SpacingType.Big: case SpacingType.Dialog: case SpacingType.WindowMargin: return 12;
        case SpacingType.Cards: case SpacingType.ControlGroup: case SpacingType.WizardFormButtons: return 10;
        default: return 6;
      }
    }
    public static Size Spacing() { return Spacing(SpacingType.Default); }
    public static Size Spacing(int amount) { return new Size(amount, amount); }
    public static Size Spacing(SpacingType type) { int a = Amount(type); return new Size(a, a); }
    public static Padding Padding() { return Padding(PaddingType.Default); }
    public static Padding Padding(int amount) { return new Padding(amount); }
    public static Padding Padding(PaddingType type)
    {
      if (type == PaddingType.None) return new Padding(0);
      if ((type & (PaddingType.Tiny | PaddingType.ExtraSmall)) != 0) return new Padding(2);
      if ((type & PaddingType.Small) != 0) return new Padding(4);
      if ((type & (PaddingType.Large | PaddingType.Dialog | PaddingType.DefaultDialog | PaddingType.Document)) != 0) return new Padding(12);
      if ((type & (PaddingType.Left | PaddingType.Right)) != 0) return new Padding((type & PaddingType.Left) != 0 ? 8 : 0, 0, (type & PaddingType.Right) != 0 ? 8 : 0, 0);
      return new Padding(8);
    }
    public static int FixedWidth() { return FixedWidth(WidthControlType.Medium); }
    public static int FixedWidth(WidthControlType type) { return type == WidthControlType.Small ? 60 : type == WidthControlType.Large ? 160 : 100; }
    public static Label NewLabel(string text) { return new Label { Text = text, VerticalAlignment = VerticalAlignment.Center }; }
    /// <summary>
    /// The bold argument is ignored here, so the label keeps the default font, whereas the host's
    /// version draws the label bold when it is true.
    /// </summary>
    public static Label NewLabel(string text, bool bold, bool wrap) { return new Label { Text = text, Wrap = wrap ? WrapMode.Word : WrapMode.None }; }
    public static Label NewLabelSeparator(string text) { return new Label { Text = text }; }
    public static Label NewLabelSeparator(string text, WrapMode wrap) { return new Label { Text = text, Wrap = wrap }; }
    public static TableRow LabelRow(string label, Control control) { return new TableRow(NewLabel(label), control); }
    /// <summary>The label and the control, the control's cell taking the spare width when scaleControl.</summary>
    public static TableRow LabelRow(string label, Control control, bool scaleControl) { return new TableRow(NewLabel(label), new TableCell(control, scaleControl)); }
    public static TableLayout LabelTableLayout(string label, Control control) { return new TableLayout(LabelRow(label, control)); }
    public static TableLayout LabelTableLayout(string label, Control control, bool scaleControl) { return new TableLayout(LabelRow(label, control, scaleControl)); }
    public static Button NewFileOpenImageButton() { return new Button { Text = "..." }; }
    public static NumericUpDownByOrderOfMagnitude NewNumericUpDownByOrderOfMagnitude(double value, bool snapForSizingMode)
    {
      return new NumericUpDownByOrderOfMagnitude { Value = value };
    }
    public static void DisablePanelColorStyling(Control control, bool backgrounds) { }
  }
}
