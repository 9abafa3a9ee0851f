// Stand-in for the host's custom linetype dialog: edits a linetype's pattern and width; draws linetype previews.
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.Forms
{
  public class LinetypeDialogCustom : CommandDialog
  {
    public LinetypeDialogCustom(RhinoDoc doc, Linetype linetype)
    {
      Title = Localization.LocalizeString("Custom Linetype", 0);
      ViewModel = new LinetypeDialogCustomViewModel(doc, linetype);
      DataContext = ViewModel;
      var pattern = new TextBox();
      pattern.TextBinding.BindDataContext((LinetypeDialogCustomViewModel m) => m.PatternString);
      var width = new NumericStepper { MinValue = 0, DecimalPlaces = 2 };
      width.ValueBinding.BindDataContext((LinetypeDialogCustomViewModel m) => m.Width);
      Content = new TableLayout
      {
        Spacing = new Size(8, 4),
        Padding = new Padding(8),
        Rows =
        {
          new TableRow(new Label { Text = Localization.LocalizeString("Pattern", 0) }, pattern),
          new TableRow(new Label { Text = Localization.LocalizeString("Width", 0) }, width)
        }
      };
    }

    /// <summary>Edits the custom linetype of the objects.</summary>
    public LinetypeDialogCustom(RhinoDoc doc, RhinoObject[] objects) : this(doc, (Linetype)null)
    {
      ViewModel = new LinetypeDialogCustomViewModel(doc, objects);
      DataContext = ViewModel;
    }

    public LinetypeDialogCustomViewModel ViewModel { get; }

    /// <summary>Draws the linetype's dashes along the middle of a width x height box: dashes as lines, gaps left
    /// blank, dots a pixel long. pixelsPerUnit 0 takes six pixels per pattern unit.</summary>
    public static void DrawLinetypePreview(RhinoDoc doc, Linetype linetype, int width, int height, Graphics g, Color color, double pixelsPerUnit)
    {
      if (linetype == null || g == null || width <= 0) return;
      if (!(pixelsPerUnit > 0)) pixelsPerUnit = 6.0;
      float y = height / 2f;
      var pen = new Pen(color, 1);
      var lengths = new List<double>();
      var solid = new List<bool>();
      for (int i = 0; i < linetype.SegmentCount; i++)
      {
        linetype.GetSegment(i, out double length, out bool isSolid);
        lengths.Add(length);
        solid.Add(isSolid);
      }
      if (lengths.Count == 0) { g.DrawLine(pen, 0, y, width, y); return; }
      double x = 0;
      for (int pass = 0; pass < 250 && x < width; pass++)
        for (int i = 0; i < lengths.Count && x < width; i++)
        {
          double step = Math.Max(1.0, lengths[i] * pixelsPerUnit);
          if (solid[i]) g.DrawLine(pen, (float)x, y, (float)Math.Min(width, x + step), y);
          x += step;
        }
    }
  }
}
