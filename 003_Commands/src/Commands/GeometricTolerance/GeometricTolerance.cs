/*
 * Maps single characters of the Y14.5-2018 tolerance font to typed symbol enums, localized names,
 * characteristic groupings and small bitmaps for dialogs. Each enum value is the character code of
 * a glyph in that font, so a char, a byte and an enum member convert into each other directly. The
 * FromChar methods test one character, the FromString methods return the first character that
 * matches, and the Has methods test that result against None. The four image methods share one
 * lazily built dictionary keyed by that byte, and draw each glyph once with the shared font at the
 * current ImageSize.
 */
#pragma warning disable 1591
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Rhino;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.GeometricTolerance
{
  static class GeometricTolerance
  {
    /// <summary>
    /// Localized base name for the dimension style that holds tolerance text.
    /// </summary>
    public static readonly string RootDimStyleName = Localization.LocalizeString("Geometric Tolerance", 2770);
    /// <summary>
    /// Font family name passed to the quartet lookup in IsFontAvailable.
    /// </summary>
    public static readonly string QuartetName = "Y14.5-2018";
    public static readonly string CrLf = "\r\n";

    /// <summary>
    /// Created on first read of ImageCache; holds images for every symbol kind in one map, because
    /// the byte codes of the different enums do not overlap apart from None, which is 0 in all of
    /// them.
    /// </summary>
    private static Dictionary<byte, Image> g_image_cache;
    private static Font g_image_font;

    /// <summary>
    /// Groups used by CharacteristicsByType to pick which symbols belong together.
    /// </summary>
    public enum CharacteristicType : byte
    {
      None = 0,
      Location = 1,
      Orientation = 2,
      Form = 3,
      Profile = 4,
      Runout = 5,
    }

    /// <summary>
    /// Values are the glyph codes drawn by CreateCharacterImage; a value cast to char gives the
    /// font character for the symbol.
    /// </summary>
    public enum CharacteristicSymbol : byte
    {
      None = 0, // no symbol

      Angularity = 178, // there is no type text for angularity
      Cylindricity = 179,
      Circularity = 180,
      Concentricity = 181,
      Straightness = 182,
      Parallelism = 183,
      Flatness = 184,
      LineProfile = 185,
      SurfaceProfile = 186,
      Symmetry = 187,
      Perpendicularity = 188,
      CircularRunout = 189,
      TotalRunout = 190,
      Position = 191,
    }

    public enum ConditionSymbol : byte
    {
      None = 0, // if the text value is 0 then there is no reason to draw anything - lets test it

      LeastMaterialCondition = 203,
      MaximumMaterialCondition = 204,
      RegardlessOfFeatureSize = 209,
    }

    public enum ZoneSymbol : byte
    {
      None = 0, // if the text value is 0 then there is no reason to draw anything

      Projected = 206 // projected tolerance zone
    }

    public enum DiameterSymbol : byte
    {
      None = 0, // if the text value is 0 then there is no reason to draw anything - lets test it

      Diameter = 216
    }

    /// <summary>
    /// Layout and composite glyph codes; here only the composite and stacked members are read, by
    /// CharacteristicSymbolFromChar.
    /// </summary>
    public enum BoxingSymbol : byte
    {
      None = 0,

      // CompositeTolerance Backwards underline
      PunctuationBackwardUnderline = 92, // '\'
      LetterBackwardUnderline = 95, // '_'
      NumericBackwardUnderline = 96, // '`'

      // WellPlaced Tolerance Braces
      OpeningBrace = 123, // '{'
      VerticalBar = 124, // '|'
      ClosingBrace = 125, // '}'

      // CompositeTolerance Backwards underline  FCF Modifiers  - (Ignores the Tolerance Braces, Vertical Bar)
      ModifierBackwardUnderline = 126, // '~' - there is a language setting so the modifier can be displayed correctly - our assumption here is all languages will use this character

      // CompositeTolerance even parentheses
      EvenCompositeTopStart = 221,
      EvenCompositeTopMid = 222,
      EvenCompositeLowStart = 228,
      EvenCompositeLowMid = 229,

      // Table representation
      BoxStart = 230, // table boarder
      BoxMid = 231, // table separator
      BoxEnd = 232, // table boarder

      // Spacing symbols
      DoubleSpace = 233,
      SingleSpace = 234,
      ThreeForthSpace = 235,
      HalfSpace = 236,
      ForthSpace = 237,
      EighthSpace = 238,
      ModifierSpace = 239, // now there is a symbol we use just for modifiers since the modifier dash changes with language

      // Composite and stacked symbols
      //   Composite deals with vertical lines used between two FCF's where there is a transition
      //   from the control frame to the location frame (no characteristic symbol ie composite location)
      //   Stacked is used when there is a transition from one control frame to a second control (characteristic symbol is included ie stacked orientation/form)
      // Tolerance Composited characteristic symbols - top symbols
      CompositePositionTop = 241,
      CompositePositionBottom = 242,
      CompositeProfileTop = 243,
      CompositeProfileBottom = 244,
      // Tolerance Stacked characteristic symbols - top symbols   ALmost no text value, since these are not generated as text and instead manually created
      StackedFlatnessTop = 245,
      StackedFlatnessBottom = 246,
    }

    /// <summary>
    /// Check whether or not the font is installed on the user's system.
    /// </summary>
    public static bool IsFontAvailable()
    {
      // Looks up the regular face, neither bold nor italic; if that finds nothing, a font is built
      // by family name so IsInstalled can still be asked.
      var font = Rhino.DocObjects.Font.FromQuartetProperties(QuartetName, false, false);
      if (font == null)
        font = new Rhino.DocObjects.Font(QuartetName);
      return font != null && font.IsInstalled;
    }

    /// <summary>
    /// Convert.ToByte throws OverflowException for a char above 255, and that exception reaches the
    /// FromString callers unchanged.
    /// </summary>
    public static CharacteristicSymbol CharacteristicSymbolFromChar(char value)
    {
      // Enum.IsDefined checks the byte against the members, so 191 gives Position and 0 gives
      // None.
      if (Enum.IsDefined(typeof(CharacteristicSymbol), Convert.ToByte(value)))
        return (CharacteristicSymbol)(byte)value;

      // Composite and stacked glyphs fold back to the characteristic they draw: 241 or 242 gives
      // Position, 243 or 244 gives SurfaceProfile, 245 or 246 gives Flatness.
      if (value == Convert.ToChar(BoxingSymbol.CompositePositionTop) || value == Convert.ToChar(BoxingSymbol.CompositePositionBottom))
        return CharacteristicSymbol.Position;
      if (value == Convert.ToChar(BoxingSymbol.CompositeProfileTop) || value == Convert.ToChar(BoxingSymbol.CompositeProfileBottom))
        return CharacteristicSymbol.SurfaceProfile;
      if (value == Convert.ToChar(BoxingSymbol.StackedFlatnessTop) || value == Convert.ToChar(BoxingSymbol.StackedFlatnessBottom))
        return CharacteristicSymbol.Flatness;
      
      return CharacteristicSymbol.None;
    }
    
    /// <summary>
    /// Scans left to right and stops at the first character that maps to a symbol; for "A" followed
    /// by (char)184 the result is Flatness. Null, empty, or no match gives None.
    /// </summary>
    public static CharacteristicSymbol CharacteristicSymbolFromString(string value)
    {
      var rc = CharacteristicSymbol.None;
      if (!string.IsNullOrEmpty(value))
      {
        foreach (var c in value)
        {
          rc = CharacteristicSymbolFromChar(c);
          if (rc != CharacteristicSymbol.None)
            break;
        }
      }
      return rc;
    }
    
    /// <summary>
    /// The null and empty check repeats the one in CharacteristicSymbolFromString, so the result
    /// for such input is false either way.
    /// </summary>
    public static bool HasCharacteristicSymbol(string value)
    {
      var rc = false;
      if (!string.IsNullOrEmpty(value))
      {
        rc = CharacteristicSymbolFromString(value) != CharacteristicSymbol.None;
      }
      return rc;
    }

    /// <summary>
    /// Only 216 and 0 are members, so every other char up to 255 gives None.
    /// </summary>
    public static DiameterSymbol DiameterSymbolFromChar(char value)
    {
      if (Enum.IsDefined(typeof(DiameterSymbol), Convert.ToByte(value))) 
        return (DiameterSymbol)(byte)value;
      return DiameterSymbol.None;
    }
    
    public static DiameterSymbol DiameterSymbolFromString(string value)
    {
      var rc = DiameterSymbol.None;
      if (!string.IsNullOrEmpty(value))
      {
        foreach (var c in value)
        {
          rc = DiameterSymbolFromChar(c);
          if (rc != DiameterSymbol.None)
            break;
        }
      }
      return rc;
    }
    
    public static bool HasDiameterSymbol(string value)
    {
      var rc = false;
      if (!string.IsNullOrEmpty(value))
      {
        rc = DiameterSymbolFromString(value) != DiameterSymbol.None;
      }
      return rc;
    }

    public static ConditionSymbol ConditionSymbolFromChar(char value)
    {
      // Matches 203, 204 and 209; any other byte value gives None.
      if (Enum.IsDefined(typeof(ConditionSymbol), Convert.ToByte(value)))
        return (ConditionSymbol)(byte)value;
      return ConditionSymbol.None;
    }
    
    public static ConditionSymbol ConditionSymbolFromString(string value)
    {
      var rc = ConditionSymbol.None;
      if (!string.IsNullOrEmpty(value))
      {
        foreach (var c in value)
        {
          rc = ConditionSymbolFromChar(c);
          if (rc != ConditionSymbol.None)
            break;
        }
      }
      return rc;
    }
    
    public static bool HasConditionSymbol(string value)
    {
      var rc = false;
      if (!string.IsNullOrEmpty(value))
      {
        rc = ConditionSymbolFromString(value) != ConditionSymbol.None;
      }
      return rc;
    }

    /// <summary>
    /// Only 206 and 0 are members, so only the projected zone glyph is recognized.
    /// </summary>
    public static ZoneSymbol ZoneSymbolFromChar(char value)
    {
      if (Enum.IsDefined(typeof(ZoneSymbol), Convert.ToByte(value)))
        return (ZoneSymbol)(byte)value;
      return ZoneSymbol.None;
    }
    
    public static ZoneSymbol ZoneSymbolFromString(string value)
    {
      var rc = ZoneSymbol.None;
      if (!string.IsNullOrEmpty(value))
      {
        foreach (var c in value)
        {
          rc = ZoneSymbolFromChar(c);
          if (rc != ZoneSymbol.None)
            break;
        }
      }
      return rc;
    }
    
    public static bool HasZoneSymbol(string value)
    {
      var rc = false;
      if (!string.IsNullOrEmpty(value))
      {
        rc = ZoneSymbolFromString(value) != ZoneSymbol.None;
      }
      return rc;
    }

    /// <summary>
    /// A value cast from an undefined byte falls through the switch and gives null rather than a
    /// string.
    /// </summary>
    public static string CharacteristicText(CharacteristicSymbol characteristic)
    {
      switch (characteristic)
      {
        case CharacteristicSymbol.None:
          return Localization.LocalizeString("None", 2771);
        case CharacteristicSymbol.Angularity:
          return Localization.LocalizeString("Angularity", 2772);
        case CharacteristicSymbol.Cylindricity:
          return Localization.LocalizeString("Cylindricity", 2773);
        case CharacteristicSymbol.Circularity:
          return Localization.LocalizeString("Circularity", 2774);
        case CharacteristicSymbol.Concentricity:
          return Localization.LocalizeString("Concentricity", 2775);
        case CharacteristicSymbol.Straightness:
          return Localization.LocalizeString("Straightness", 2776);
        case CharacteristicSymbol.Parallelism:
          return Localization.LocalizeString("Parallelism", 2777);
        case CharacteristicSymbol.Flatness:
          return Localization.LocalizeString("Flatness", 2778);
        case CharacteristicSymbol.LineProfile:
          return Localization.LocalizeString("Line Profile", 2779);
        case CharacteristicSymbol.SurfaceProfile:
          return Localization.LocalizeString("Surface Profile", 2780);
        case CharacteristicSymbol.Symmetry:
          return Localization.LocalizeString("Symmetry", 2781);
        case CharacteristicSymbol.Perpendicularity:
          return Localization.LocalizeString("Perpendicularity", 2782);
        case CharacteristicSymbol.CircularRunout:
          return Localization.LocalizeString("Circular Runout", 2783);
        case CharacteristicSymbol.TotalRunout:
          return Localization.LocalizeString("Total Runout", 2784);
        case CharacteristicSymbol.Position:
          return Localization.LocalizeString("Position", 2785);
      }
      return null;
    }

    public static string ConditionText(ConditionSymbol condition)
    {
      switch (condition)
      {
        case ConditionSymbol.None:
          return Localization.LocalizeString("None", 2786);
        case ConditionSymbol.LeastMaterialCondition:
          return Localization.LocalizeString("Least Material Condition (LMC)", 2787);
        case ConditionSymbol.MaximumMaterialCondition:
          return Localization.LocalizeString("Maximum Material Condition (MMC)", 2788);
        case ConditionSymbol.RegardlessOfFeatureSize:
          return Localization.LocalizeString("Regardless of Feature Size (RFS)", 2789);
      }
      return null;
    }

    /// <summary>
    /// Gives the short abbreviations, while ConditionText gives the full names with the
    /// abbreviation in parentheses.
    /// </summary>
    public static string ConditionToolTip(ConditionSymbol condition)
    {
      switch (condition)
      {
        case ConditionSymbol.None:
          return Localization.LocalizeString("None", 2790);
        case ConditionSymbol.LeastMaterialCondition:
          return Localization.LocalizeString("LMC", 2791);
        case ConditionSymbol.MaximumMaterialCondition:
          return Localization.LocalizeString("MMC", 2792);
        case ConditionSymbol.RegardlessOfFeatureSize:
          return Localization.LocalizeString("RFS", 2793);
      }
      return null;
    }

    /// <summary>
    /// Returns the characteristic symbols for a given characteristic type.
    /// </summary>
    /// <param name="characteristicType">The CharacteristicType type.</param>
    /// <returns>All the symbol values for the CharacteristicType type.</returns>
    public static CharacteristicSymbol[] CharacteristicsByType(CharacteristicType characteristicType)
    {
      var properties = new List<CharacteristicSymbol> ();

      switch (characteristicType)
      {
      case CharacteristicType.None:
          properties.Add (CharacteristicSymbol.None);
        break;

      case CharacteristicType.Location:
          properties.Add (CharacteristicSymbol.Position);
          properties.Add (CharacteristicSymbol.Concentricity);
          properties.Add (CharacteristicSymbol.Symmetry);
        break;

      case CharacteristicType.Orientation:
          properties.Add (CharacteristicSymbol.Parallelism);
          properties.Add (CharacteristicSymbol.Angularity);
          properties.Add (CharacteristicSymbol.Perpendicularity);
        break;

      case CharacteristicType.Form:
          properties.Add (CharacteristicSymbol.Cylindricity);
          properties.Add (CharacteristicSymbol.Flatness);
          properties.Add (CharacteristicSymbol.Circularity);
          properties.Add (CharacteristicSymbol.Straightness);
        break;

      case CharacteristicType.Profile:
          properties.Add (CharacteristicSymbol.SurfaceProfile);
          properties.Add (CharacteristicSymbol.LineProfile);
        break;

      case CharacteristicType.Runout:
          properties.Add (CharacteristicSymbol.CircularRunout);
          properties.Add (CharacteristicSymbol.TotalRunout);
        break;
      }
      return properties.ToArray ();
    }

    /// <summary>
    /// The dictionary is built on first access and then returned on every later call, so all image
    /// methods add to the same map.
    /// </summary>
    public static Dictionary<byte, Image> ImageCache
    {
      get
      {
        if (g_image_cache == null)
        {
          g_image_cache = new Dictionary<byte, Image>();
        }
        return g_image_cache;
      }
    }

    public static Font ImageFont
    {
      get
      {
        if (g_image_font == null)
        {
          // Size 12 is in the font's own units; the glyph is later centered in an ImageSize
          // square, so a glyph larger than that square is clipped.
          g_image_font = Eto.Drawing.Fonts.Cached("Y14.5-2018", 12);
        }
        return g_image_font;
      }
    }
    
    /// <summary>
    /// The first call for a value draws and stores its image; later calls return that same Image
    /// object, for example ConditionImage(MaximumMaterialCondition) is stored under 204.
    /// </summary>
    public static Image CharacteristicImage(CharacteristicSymbol value)
    {
      byte b = Convert.ToByte(value);
      if (!ImageCache.TryGetValue(b, out var image))
      {
        // Convert.ToChar on the enum goes through its byte value, so the drawn character equals
        // the enum's numeric code.
        image = CreateCharacterImage(Convert.ToChar(value));
        ImageCache.Add(b, image);
      }
      return image;
    }
    
    public static Image DiameterImage(DiameterSymbol value)
    {
      byte b = Convert.ToByte(value);
      if (!ImageCache.TryGetValue(b, out var image))
      {
        image = CreateCharacterImage(Convert.ToChar(value));
        ImageCache.Add(b, image);
      }
      return image;
    }

    public static Image ConditionImage(ConditionSymbol value)
    {
      byte b = Convert.ToByte(value);
      if (!ImageCache.TryGetValue(b, out var image))
      {
        image = CreateCharacterImage(Convert.ToChar(value));
        ImageCache.Add(b, image);
      }
      return image;
    }

    public static Image ZoneImage(ZoneSymbol value)
    {
      byte b = Convert.ToByte(value);
      if (!ImageCache.TryGetValue(b, out var image))
      {
        image = CreateCharacterImage(Convert.ToChar(value));
        ImageCache.Add(b, image);
      }
      return image;
    }

    /// <summary>
    /// The bitmap is ImageSize pixels square with an alpha channel, so only the glyph is painted
    /// and the rest stays transparent.
    /// </summary>
    static Image CreateCharacterImage(char character)
    {
      var image = new Bitmap(ImageSize, ImageSize, PixelFormat.Format32bppRgba);
      using (var g = new Graphics(image))
      {
        var font = ImageFont;
        var size = font.MeasureString(character.ToString());
        // The cast binds before the division, so the difference is truncated and then halved as an
        // integer: a square of 20 and a glyph 11.5 wide give 8 and then x = 4.
        int xPos = (int)(ImageSize - size.Width) / 2;
        int yPos = (int)(ImageSize - size.Height) / 2;
        // On macOS the system control text color is used; elsewhere the application's enabled text
        // paint color is converted to an Eto color.
        var brush = new SolidBrush(HostUtils.RunningOnOSX ? SystemColors.ControlText : ApplicationSettings.AppearanceSettings.GetPaintColor(ApplicationSettings.PaintColor.TextEnabled).ToEto());
        g.DrawText(font, brush, xPos, yPos, character.ToString());
        // The Graphics object is disposed as the method returns, after drawing; the bitmap goes to
        // the caller, and the image methods store it in the cache.
        return image;
      }
    }

    /// <summary>
    /// Default edge length in pixels for new symbol images.
    /// </summary>
    static int g_image_size = 20;

    /// <summary>
    /// A new value changes only images drawn afterwards; images already cached keep the size they
    /// were drawn at.
    /// </summary>
    public static int ImageSize
    {
      get => g_image_size;
      set => g_image_size = value;
    }
  }
}
