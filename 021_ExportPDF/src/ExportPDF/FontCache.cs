/*
 * Builds PDF Unicode TrueType fonts from Rhino fonts and caches them in a static dictionary shared
 * by every FontCache instance. GetFont swaps an uninstalled font for its substitute and looks it
 * up by name and style. On a miss it builds the font, using Arial if construction throws. On every
 * call it then sets size and style flags on the cached object. GetFontData reads a font's raw
 * bytes through GDI.
 */
using System.Collections.Generic;
using System.Drawing;
using Xfinium.Pdf.Graphics;

namespace ExportPDF
{
  internal class FontCache
  {
    static Dictionary<string, PdfUnicodeTrueTypeFont> _fonts = new Dictionary<string, PdfUnicodeTrueTypeFont>();
    /// <summary>
    /// After clearing, the next GetFont call for each key builds its font again.
    /// </summary>
    public static void ClearCachedDictionary() => _fonts.Clear();

    public PdfUnicodeTrueTypeFont GetFont(Rhino.DocObjects.Font rhinoFont, float heightEm, System.Drawing.FontStyle style)
    {
      if (!rhinoFont.IsInstalled)
      {
        var substitute = rhinoFont.GetSubstituteFont();
        if (substitute != null)
          rhinoFont = substitute;
      }

      var name = rhinoFont.LogfontName;
      // The style part is the enum's text, for example "Arial:Bold, Italic".
      var key = $"{name}:{style}";  // without the heghtEm, so truetype data can be cached
      PdfUnicodeTrueTypeFont answer = null;
      if (!_fonts.TryGetValue(key, out answer))
      {
        answer = null;
        try
        {
          using (var font = new Font(name, heightEm, style, GraphicsUnit.Pixel))
          {
            answer = new PdfUnicodeTrueTypeFont(font, true);
          }
        }
        catch (System.Exception)
        {
          using (var font = new Font("Arial", heightEm, style, GraphicsUnit.Pixel))
          {
            answer = new PdfUnicodeTrueTypeFont(font, true);
          }
        }
        _fonts[key] = answer;
      }

      if (answer != null)
      {
        // One object is shared per key, so each call overwrites the size and flags that earlier
        // callers also see.
        answer.Size = heightEm;
        answer.Bold = style.HasFlag(System.Drawing.FontStyle.Bold);
        answer.Italic = style.HasFlag(System.Drawing.FontStyle.Italic);
        answer.Underline = style.HasFlag(System.Drawing.FontStyle.Underline);
        answer.Strikethrough = style.HasFlag(System.Drawing.FontStyle.Strikeout);
      }

      return answer;
    }

    byte[] GetFontData(string name, float heightEm, FontStyle style)
    {
      using (var font = new Font(name, heightEm, style, GraphicsUnit.Pixel))
      using (var bmp = new Bitmap(1, 1))
      using (var dc = Graphics.FromImage(bmp))
      {
        IntPtr hDC = dc.GetHdc();
        byte[] data = null;
        var hfont = font.ToHfont();
        try
        {
          UnsafeNativeMethods.SelectObject(hDC, hfont);
          // A first call with a null buffer returns the size needed; the second fills an array of
          // that size. Table 0 requests the whole font file.
          uint size = UnsafeNativeMethods.GetFontData(hDC, 0, 0, data, 0);
          data = new byte[size];
          UnsafeNativeMethods.GetFontData(hDC, 0, 0, data, size);
        }
        finally
        {
#pragma warning disable CA1416 // Validate platform compatibility
          UnsafeNativeMethods.DeleteObject(hfont);
#pragma warning restore CA1416 // Validate platform compatibility
        }
        dc.ReleaseHdc(hDC);
        return data;
      }
    }

  }
}
