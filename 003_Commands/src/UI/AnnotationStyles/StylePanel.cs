using Eto.Forms;
using Rhino;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// All settings of one annotation style, one tab per group (text, dimensions, arrows, units,
  /// tolerance, leaders). The tabs take this panel's data context, a StyleViewModel.
  /// </summary>
  class StylePanel : StyleBasePanel
  {
    /// <summary>Width of the edit controls in the setting panels.</summary>
    public static int EditWidth => 120;

    public StylePanel(RhinoDoc doc)
      : base(false)
    {
      Content = new TabControl
      {
        Pages =
        {
          Page(Localization.LocalizeString("Text", 1138), new FontPanel(), new TextPanel()),
          Page(Localization.LocalizeString("Dimensions", 1139), new LinePanel()),
          Page(Localization.LocalizeString("Arrows", 1140), new ArrowPanel()),
          Page(Localization.LocalizeString("Length Units", 1141), new LengthUnitsPanel(doc)),
          Page(Localization.LocalizeString("Angular Units", 1142), new AngularUnitsPanel()),
          Page(Localization.LocalizeString("Tolerance", 1143), new TolerancePanel()),
          Page(Localization.LocalizeString("Leaders", 1144), new LeaderPanel())
        }
      };
    }

    static TabPage Page(string text, params Control[] panels)
    {
      var layout = new StackLayout { Orientation = Orientation.Vertical, Spacing = StandardLayout.Spacing.Height, Padding = StandardLayout.Padding, HorizontalContentAlignment = HorizontalAlignment.Stretch };
      foreach (var panel in panels)
        layout.Items.Add(panel);
      return new TabPage { Text = text, Content = new Scrollable { Content = layout, Border = BorderType.None } };
    }
  }
}
