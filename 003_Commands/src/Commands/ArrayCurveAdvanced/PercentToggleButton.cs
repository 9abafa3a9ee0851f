/*
 * Toggle button showing a "%" glyph. Its font is refitted whenever the control's size changes, so
 * the glyph fills a fixed fraction of the button's width and height.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
namespace Commands.Commands.ArrayCurveAdvanced;
/// <summary>
/// Percent / Absolute toggle.
/// </summary>
public sealed class PercentToggleButton : ToggleButton
{
    private const float GlyphHeightFraction = 0.68f;
    private const float GlyphWidthFraction  = 0.78f;

    // last size the font was fitted to
    private int m_fit_width = -1;
    private int m_fit_height = -1;

    public PercentToggleButton()
    {
        Text = "%";
        Width = 32;
        ToolTip = Localization.LocalizeString("As percent  ", 2675).Trim();

        SizeChanged += (_, _) => FitFont();
    }
    private void FitFont()
    {
        int w = Width, h = Height;
        // Skips zero or negative sizes and the size already fitted, so repeated SizeChanged events
        // with an unchanged size do no work.
        if (w <= 0 || h <= 0 || (w == m_fit_width && h == m_fit_height))
            return;

        m_fit_width = w;
        m_fit_height = h;

        Font baseFont = Font ?? SystemFonts.Default();
        FontFamily fam = baseFont.Family;
        float targetW = Math.Max(1f, w * GlyphWidthFraction);
        float targetH = Math.Max(1f, h * GlyphHeightFraction);

        // Measures the text at 10 pt, then takes the smaller width or height ratio as the scale.
        // For example, a 32x24 button targets 24.96x16.32; a glyph measuring 8x12 gives scale
        // min(3.12, 1.36) = 1.36, so 13.6 pt, with 5 pt as the floor.
        SizeF unitGlyph = new Font(fam, 10f, FontStyle.None).MeasureString(Text);
        if (unitGlyph.Width <= 0 || unitGlyph.Height <= 0)
            return;

        float scale = Math.Min(targetW / unitGlyph.Width, targetH / unitGlyph.Height);
        float pt = Math.Max(5f, 10f * scale);

        Font = new Font(fam, pt, FontStyle.None);
    }
}
