using Eto.Drawing;
using Eto.Forms;
using Eto.Serialization.Xaml;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using System;


namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Side panel holding the styles grid above the button column; the grid row takes all spare
  /// height.
  /// </summary>
  class NavigationPanel : Panel
  {
    public NavigationPanel()
    {
      this.MinimumSize = new Size(300, 100);
      StylesGrid = new StylesGridView();

      var buttons = new StylesButtonColumn { HorizontalContentAlignment = HorizontalAlignment.Stretch };

      // create main table layout for the navigation panel
      TableLayout tableLayout = new TableLayout();
      tableLayout.Spacing = StandardLayout.Spacing;

      // add in first elements to the table
      tableLayout.Rows.Add(new TableRow(StylesGrid) { ScaleHeight = true });
      tableLayout.Rows.Add(buttons);

      this.Content = tableLayout;
    }

    /// <summary>
    /// Width is capped at 300 after every resize, so with the 300 minimum the panel never grows
    /// wider than that.
    /// </summary>
    protected override void OnSizeChanged(System.EventArgs e)
    {
      base.OnSizeChanged(e);

      // User can make the panel as wide as they like, but we want an
      // upper bound on how wide the panel can be.
      if (Width > 300)
        Width = 300;
    }
    public StylesGridView StylesGrid { get; }
  }
}
