using System;
using System.Collections.Generic;
using Commands.Commands.Calc.Calculators;
using Commands.Commands.Calc.Commands;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.Calc.Views
{
  // View-layer helpers shared by the standard and RPN calculator views: the calculator key /
  // display factories and the scale-to-fit layout plumbing.
  internal static class CalcViewHelpers
  {
    /// <summary>
    /// Gap in pixels between cells and around the body; used for both the row spacing and the outer
    /// padding.
    /// </summary>
    public const int Spacing = 3;

    // Horizontal space the button template reserves for its padding; subtracted from a key's width
    // when fitting its label.
    const float ButtonChromeWidth = 10f;

    // Calculator key; clicking it runs the given action.
    public static Button Key(string text, Action onClick)
    {
      var button = new Button { Text = text };
      // The floor keeps a key usable when scaling shrinks the panel; larger sizes come from the
      // row and cell scaling.
      button.MinimumSize = new Size(28, 26);
      // The action runs with no arguments, so one handler can serve both the key face and the
      // keyboard path.
      button.Click += (sender, e) => onClick();
      return button;
    }

    // Key with a hover tip — the tip is the one place a key's machine name is still spelled out,
    // alongside its visible symbol (e.g. "yˣ" with tip "Exponent", "CE" with "Clear entry").
    public static Button Key(string text, string toolTip, Action onClick)
    {
      var button = Key(text, onClick);
      button.ToolTip = toolTip;
      return button;
    }

    // Key whose face is a Rhino icon; the tooltip carries the name the glyph conveys.
    public static ImageButton ImageKey(string resourceId, string toolTip, Action onClick)
    {
      var button = new ImageButton
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(resourceId, new Size(16, 16)),
        ToolTip = toolTip
      };
      button.Click += (sender, e) => onClick();
      return button;
    }

    // Read-only, right-aligned value display.
    public static TextBox Display()
    {
      // Starts at "0" to match the engine's initial DisplayText, so nothing flickers before the
      // first refresh.
      return new TextBox { Text = "0", ReadOnly = true, TextAlignment = TextAlignment.Right };
    }

    // Display + Go button side by side; only the display takes the extra width.
    static TableLayout DisplayRow(Control display, Control go)
    {
      var row = new TableLayout { Spacing = new Size(Spacing, 0) };
      // Only the display cell is marked to scale, so the Go control keeps its natural width.
      row.Rows.Add(new TableRow(new TableCell(display, true), new TableCell(go, false)));
      return row;
    }

    // Builds the whole calculator body: a display row plus one row per [cells] (left to right, all scaled),
    // every key row ScaleHeight and every cell ScaleWidth, so the keys scale as one uniform unit.
    public static TableLayout BuildScaled(Control display, Control go, IReadOnlyList<Control[]> rows)
    {
      var layout = new TableLayout { Spacing = new Size(Spacing, Spacing), Padding = new Padding(Spacing) };
      layout.Rows.Add(new TableRow { Cells = { DisplayRow(display, go) } });
      foreach (var row in rows)
      {
        var cells = new TableRow();
        foreach (var cell in row)
          cells.Cells.Add(new TableCell(cell, true));
        var line = new TableLayout { Spacing = new Size(Spacing, 0), Rows = { cells } };
        // Each key row is its own nested table so rows with different key counts don't force a
        // shared column grid.
        layout.Rows.Add(new TableRow(line) { ScaleHeight = true });
      }
      return layout;
    }

    // Number of decimal places the engine should round results to, or -1 for up to 15 significant digits:
    // the document's distance precision when that option is on.
    public static int CurrentDecimalPlaces()
    {
      // A null Instance counts as off, giving -1 rather than the document precision.
      return CalcCommand.Instance?.UseDocumentPrecision == true ? DocumentPrecision() : -1;
    }

    // The active document's distance display precision, or 0 when there is no active document.
    public static int DocumentPrecision()
    {
      // Zero with no document means "round to whole numbers" whenever document precision is on.
      return RhinoDoc.ActiveDoc?.ModelDistanceDisplayPrecision ?? 0;
    }

    // Font for key text: the default font when scaling is off, otherwise 40% of the (scaled) key height,
    // kept between 8 and 42.
    public static Font ComputeFont(bool scaleText, float effectiveButtonHeight)
    {
      if (!scaleText)
        return SystemFonts.Default();
      // For example, a 50 px key gives 20 pt, a 15 px key is clamped up to 8 pt and a 120 px key
      // down to 42 pt.
      return SystemFonts.Default(Math.Max(8f, Math.Min(effectiveButtonHeight * 0.4f, 42f)));
    }

    // Font for text in a box of the given width and key height: ComputeFont's size, stepped down only
    // if that size's text overflows the box's usable width (the box width minus ButtonChromeWidth),
    // never below 8. Measures with an Eto Graphics context.
    public static Font ComputeFont(bool scaleText, float effectiveButtonHeight, float effectiveButtonWidth, string text)
    {
      var font = ComputeFont(scaleText, effectiveButtonHeight);
      var textBoxWidth = effectiveButtonWidth - ButtonChromeWidth;
      // An empty label, or a key narrower than its padding, keeps the height-based font and is not
      // measured.
      if (!scaleText || string.IsNullOrEmpty(text) || textBoxWidth <= 0f)
        return font;
      var measuredWidth = s_measureGraphics.MeasureString(font, text).Width;
      if (measuredWidth <= textBoxWidth)
        return font;
      // Shrinks in proportion to the overflow, e.g. a 20 pt label measuring 60 in a 40 wide box
      // becomes 13.3 pt, still floored at 8.
      return SystemFonts.Default(Math.Max(8f, font.Size * (textBoxWidth / measuredWidth)));
    }

    // Drawing context used to measure key labels (see ComputeFont).
    static readonly Graphics s_measureGraphics = new Graphics(new Bitmap(1, 1, PixelFormat.Format32bppRgba));

    // Sets the key's icon to the proportional size for the (optionally scaled) key height (16 to 48).
    public static void ScaleIcon(ImageButton button, string resourceId, bool scaleText, float effectiveButtonHeight)
    {
      // For example, a 50 px key gives a 30 px icon; without scaling the icon stays 16 px.
      var side = scaleText ? (int)Math.Max(16f, Math.Min(effectiveButtonHeight * 0.6f, 48f)) : 16;
      button.Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(resourceId, new Size(side, side));
    }
  }
}
