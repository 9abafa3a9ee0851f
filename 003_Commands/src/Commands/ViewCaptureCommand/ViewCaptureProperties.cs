/*
 * Holds the view capture settings as width and height in the chosen unit and turns them into
 * pixels whenever a pixel size is needed. FromSettings loads a model from persistent settings and
 * SaveToSettings writes it back under the same keys. In between, the panel or the command options
 * edit it through the properties. Setters that change the capture call Changed, which re-announces
 * the pixel size, the preview size and, when Update is on, the preview bitmap. Setters that
 * rescale width or height write the fields directly, so the aspect-ratio lock and the
 * notifications do not fire a second time.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.UI;

namespace Commands.Commands.ViewCaptureCommand
{
  /// <summary>
  /// The capture settings the view capture panel and the command options edit: the view, the size
  /// in a unit with its dpi or pixel scale, and the drawing options. Sizes in inches, millimeters
  /// and centimeters turn into pixels with the dpi (25.4 mm and 2.54 cm to the inch, as the command
  /// sizes them from the viewport).
  /// </summary>
  class ViewCaptureProperties : ViewModel
  {
    /// <summary>
    /// Display names by unit; ResolutionInPixels takes the pixels entry as the suffix of its text.
    /// </summary>
    public static readonly Dictionary<SizeUnit, string> units = new Dictionary<SizeUnit, string>
    {
      { SizeUnit.Pixels, Localization.LocalizeString("pixels", 1125) },
      { SizeUnit.Inches, Localization.LocalizeString("inches", 1126) },
      { SizeUnit.Millimeters, Localization.LocalizeString("millimeters", 1127) },
      { SizeUnit.Centimeters, Localization.LocalizeString("centimeters", 1128) },
    };

    /// <summary>
    /// Command option values for the units, listed in the same order as the units dictionary above.
    /// </summary>
    public static readonly List<LocalizeStringPair> localized_units = new List<LocalizeStringPair>
    {
      Localization.LocalizeCommandOptionValue("Pixels", 1129),
      Localization.LocalizeCommandOptionValue("Inches", 1130),
      Localization.LocalizeCommandOptionValue("Millimeters", 1131),
      Localization.LocalizeCommandOptionValue("Centimeters", 1132),
    };

    /// <summary>
    /// One entry per Resolutions value: Viewport and Custom get words, every other value gets its
    /// size, so R640X480 reads "640 x 480". Every other value must therefore be named letter,
    /// width, X, height, or int.Parse throws while the static fields initialize.
    /// </summary>
    public static readonly Dictionary<Resolutions, string> resolutions = Enum.GetValues(typeof(Resolutions)).Cast<Resolutions>()
      .ToDictionary(r => r, r => r == Resolutions.Viewport ? Localization.LocalizeString("Viewport", 1133)
                              : r == Resolutions.Custom ? Localization.LocalizeString("Custom", 1134)
                              : PresetSize(r).Width + " x " + PresetSize(r).Height);

    /// <summary>The pixel size of a preset resolution, read from its name (R640X480 is 640 by 480).</summary>
    static Eto.Drawing.Size PresetSize(Resolutions r)
    {
      // Substring(1) drops the leading letter and the split is on an upper-case X: "R640X480"
      // gives "640" and "480".
      var parts = r.ToString().Substring(1).Split('X');
      return new Eto.Drawing.Size(int.Parse(parts[0], CultureInfo.InvariantCulture), int.Parse(parts[1], CultureInfo.InvariantCulture));
    }

    readonly RhinoView[] m_views;
    readonly string m_file_name;
    readonly bool m_to_file;

    ViewCaptureProperties(RhinoView[] views, string fileName, bool toFile)
    {
      // A null array becomes empty, so ViewsNames lists nothing and View returns null instead of
      // failing.
      m_views = views ?? new RhinoView[0];
      m_file_name = fileName;
      m_to_file = toFile;
    }

    public static ViewCaptureProperties FromSettings(PersistentSettings settings, RhinoView[] views, string fileName, bool toFile)
    {
      // The fields are set directly, so loading raises no notifications and neither the aspect
      // lock nor the unit conversion runs; the view index stays 0, the first view.
      var model = new ViewCaptureProperties(views, fileName, toFile);
      model.m_unit = (SizeUnit)settings.GetInteger("Unit", (int)SizeUnit.Pixels);
      model.m_resolution_source = (Resolutions)settings.GetInteger("ResolutionSource", (int)Resolutions.Viewport);
      model.m_width = settings.GetDouble("Width", 800);
      model.m_height = settings.GetDouble("Height", 600);
      model.m_dpi = settings.GetDouble("Dpi", 300);
      model.m_resolution_scale = settings.GetDouble("Scale", 1.0);
      model.m_lock_aspect_ratio = settings.GetBool("LockAspectRatio", true);
      model.m_draw_grid = settings.GetBool("DrawGrid", false);
      model.m_draw_axes = settings.GetBool("DrawAxes", false);
      model.m_draw_grid_axes = settings.GetBool("DrawGridAxes", false);
      model.m_transparent = settings.GetBool("TransparentBackground", false);
      model.m_passes = settings.GetInteger("Passes", 50);
      // A preset source recomputes width and height from its pixel size in the loaded unit:
      // R640X480 in inches at 300 dpi gives about 2.133 by 1.6. Viewport and Custom keep the
      // stored width and height.
      if (model.m_resolution_source != Resolutions.Viewport && model.m_resolution_source != Resolutions.Custom)
        model.ApplyPreset();
      return model;
    }

    public void SaveToSettings(PersistentSettings settings)
    {
      // Extension, Update and ViewIndex are not stored.
      settings.SetInteger("Unit", (int)Unit);
      settings.SetInteger("ResolutionSource", (int)ResolutionSource);
      settings.SetDouble("Width", Width);
      settings.SetDouble("Height", Height);
      settings.SetDouble("Dpi", Dpi);
      settings.SetDouble("Scale", ResolutionScale);
      settings.SetBool("LockAspectRatio", LockAspectRatio);
      settings.SetBool("DrawGrid", DrawGrid);
      settings.SetBool("DrawAxes", DrawAxes);
      settings.SetBool("DrawGridAxes", DrawGridAxes);
      settings.SetBool("TransparentBackground", Transparent);
      settings.SetInteger("Passes", Passes);
    }

    /// <summary>When on, the preview bitmap follows every change.</summary>
    public bool Update { get; set; }

    /// <summary>The file type written: only png keeps a transparent background.</summary>
    public string Extension
    {
      get => m_extension;
      set
      {
        // TransparentEnabled is re-announced only when SetProperty reports a change.
        if (SetProperty(value, ref m_extension))
          RaisePropertyChanged(nameof(TransparentEnabled));
      }
    }
    string m_extension;

    /// <summary>
    /// The comparison ignores case and expects the extension without a dot.
    /// </summary>
    public bool TransparentEnabled => string.Equals(Extension, "png", StringComparison.OrdinalIgnoreCase);

    public IEnumerable<string> ViewsNames => m_views.Select(v => v.ActiveViewport.Name).ToList();

    public int ViewIndex
    {
      get => m_view_index;
      set
      {
        // An index outside the views leaves the current view in place and announces nothing.
        if (value < 0 || value >= m_views.Length || !SetProperty(value, ref m_view_index))
          return;
        // With the viewport as source, a new view brings its own viewport size.
        if (ResolutionSource == Resolutions.Viewport)
          SizeFromViewport();
        RaisePropertyChanged(nameof(IsRaytrace));
        Changed();
      }
    }
    int m_view_index;

    /// <summary>
    /// The setter keeps the index non-negative, so only the upper bound is checked; with no views
    /// this returns null.
    /// </summary>
    RhinoView View => m_view_index < m_views.Length ? m_views[m_view_index] : null;

    /// <summary>A view in a realtime (raytraced) display mode takes a number of passes.</summary>
    public bool IsRaytrace => View?.DisplayPipeline?.DisplayPipelineAttributes?.RealtimeDisplayId is Guid id && id != Guid.Empty;

    public SizeUnit Unit
    {
      get => m_unit;
      set
      {
        if (m_unit == value)
          return;
        // The size stays the same number of pixels in the new unit.
        var pixels = ConvertToPixels();
        m_unit = value;
        m_width = FromPixels(pixels.Width);
        m_height = FromPixels(pixels.Height);
        RaisePropertyChanged();
        RaisePropertyChanged(nameof(Width));
        RaisePropertyChanged(nameof(Height));
        RaisePropertyChanged(nameof(DpiScale));
        RaisePropertyChanged(nameof(DpiScaleLabel));
        Changed();
      }
    }
    SizeUnit m_unit;

    public Resolutions ResolutionSource
    {
      get => m_resolution_source;
      set
      {
        if (!SetProperty(value, ref m_resolution_source))
          return;
        // Viewport and preset sources overwrite width and height; Custom keeps the current ones.
        if (value == Resolutions.Viewport)
          SizeFromViewport();
        else if (value != Resolutions.Custom)
          ApplyPreset();
        RaisePropertyChanged(nameof(IsCustomResolution));
        Changed();
      }
    }
    Resolutions m_resolution_source;

    public bool IsCustomResolution => ResolutionSource == Resolutions.Custom;

    public bool LockAspectRatio
    {
      get => m_lock_aspect_ratio;
      set => SetProperty(value, ref m_lock_aspect_ratio);
    }
    bool m_lock_aspect_ratio;

    public double Width
    {
      get => m_width;
      set
      {
        var old = m_width;
        if (!SetProperty(value, ref m_width))
          return;
        // Keeps the ratio: at 800 by 600, setting the width to 1000 gives a height of 750. With an
        // old value of 0 the other side is left as it is, which also avoids dividing by zero. The
        // field is written directly so the Height setter does not rescale the width back.
        if (LockAspectRatio && old > 0 && m_height > 0)
        {
          m_height = m_height * value / old;
          RaisePropertyChanged(nameof(Height));
        }
        Changed();
      }
    }
    double m_width;

    public double Height
    {
      get => m_height;
      set
      {
        var old = m_height;
        if (!SetProperty(value, ref m_height))
          return;
        if (LockAspectRatio && old > 0 && m_width > 0)
        {
          m_width = m_width * value / old;
          RaisePropertyChanged(nameof(Width));
        }
        Changed();
      }
    }
    double m_height;

    public double Dpi
    {
      get => m_dpi;
      set
      {
        // Width and height stay the same numbers in their unit, so the pixel count follows the
        // dpi: 2 inches is 600 px at 300 dpi and 300 px at 150.
        if (SetProperty(value, ref m_dpi))
        {
          RaisePropertyChanged(nameof(DpiScale));
          Changed();
        }
      }
    }
    double m_dpi;

    public double ResolutionScale
    {
      get => m_resolution_scale;
      set
      {
        if (SetProperty(value, ref m_resolution_scale))
        {
          RaisePropertyChanged(nameof(DpiScale));
          Changed();
        }
      }
    }
    double m_resolution_scale;

    /// <summary>The one field the panel shows for both: the scale for pixels, the dpi for other units.</summary>
    public double DpiScale
    {
      get => Unit == SizeUnit.Pixels ? ResolutionScale : Dpi;
      set
      {
        if (Unit == SizeUnit.Pixels)
          ResolutionScale = value;
        else
          Dpi = value;
      }
    }

    public string DpiScaleLabel => Unit == SizeUnit.Pixels ? Localization.LocalizeString("Scale", 1135) : Localization.LocalizeString("DPI", 1136);

    public string ResolutionInPixels
    {
      get
      {
        var size = ConvertToPixels();
        // For example "1600 x 1200 pixels".
        return string.Format(CultureInfo.CurrentCulture, "{0} x {1} {2}", size.Width, size.Height, units[SizeUnit.Pixels]);
      }
    }

    public bool DrawGrid { get => m_draw_grid; set { if (SetProperty(value, ref m_draw_grid)) Changed(); } }
    bool m_draw_grid;
    public bool DrawAxes { get => m_draw_axes; set { if (SetProperty(value, ref m_draw_axes)) Changed(); } }
    bool m_draw_axes;
    public bool DrawGridAxes { get => m_draw_grid_axes; set { if (SetProperty(value, ref m_draw_grid_axes)) Changed(); } }
    bool m_draw_grid_axes;
    public bool Transparent { get => m_transparent; set { if (SetProperty(value, ref m_transparent)) Changed(); } }
    bool m_transparent;
    /// <summary>
    /// Passes does not call Changed, so the preview is not refreshed for it.
    /// </summary>
    public int Passes { get => m_passes; set => SetProperty(value, ref m_passes); }
    int m_passes;

    /// <summary>The size of the preview: the capture's aspect ratio in a box of 200 pixels.</summary>
    public Eto.Drawing.Size BitmapSize
    {
      get
      {
        var size = ConvertToPixels();
        // An empty or negative size falls back to a 200 by 200 square.
        if (size.Width <= 0 || size.Height <= 0)
          return new Eto.Drawing.Size(200, 200);
        // The longer side becomes 200: 1600 by 1200 gives f = 0.125 and 200 by 150. The floor of 1
        // keeps a thin capture such as 4000 by 10 from shrinking to 0.
        double f = 200.0 / Math.Max(size.Width, size.Height);
        return new Eto.Drawing.Size(Math.Max(1, (int)(size.Width * f)), Math.Max(1, (int)(size.Height * f)));
      }
    }

    /// <summary>A small capture of the chosen view with the chosen options.</summary>
    public Eto.Drawing.Image ViewBitmap
    {
      get
      {
        var view = View;
        // The capture only runs when Update is on and a view exists.
        if (!Update || view == null)
          return null;
        var size = BitmapSize;
        var bitmap = new ViewCapture
        {
          Width = size.Width,
          Height = size.Height,
          ScaleScreenItems = false,
          DrawAxes = DrawAxes,
          DrawGrid = DrawGrid,
          DrawGridAxes = DrawGridAxes,
          TransparentBackground = Transparent,
          Preview = true
        }.CaptureToBitmap(view);
        // A failed capture gives a null bitmap and so a null image.
        return bitmap?.ToEto();
      }
    }

    /// <summary>The capture size in pixels: the size times the scale for pixels, else the size in inches times the dpi.</summary>
    public Eto.Drawing.Size ConvertToPixels()
    {
      return new Eto.Drawing.Size(ToPixels(Width), ToPixels(Height));
    }

    int ToPixels(double value)
    {
      switch (Unit)
      {
        case SizeUnit.Inches: return (int)Math.Round(value * Dpi);
        // For example 50 mm at 300 dpi is 50 / 25.4 * 300 = 590.55, rounded to 591 px.
        case SizeUnit.Millimeters: return (int)Math.Round(value / 25.4 * Dpi);
        case SizeUnit.Centimeters: return (int)Math.Round(value / 2.54 * Dpi);
        default: return (int)Math.Round(value * ResolutionScale);
      }
    }

    double FromPixels(int pixels)
    {
      switch (Unit)
      {
        case SizeUnit.Inches: return Dpi > 0 ? pixels / Dpi : m_width;
        case SizeUnit.Millimeters: return Dpi > 0 ? 25.4 * pixels / Dpi : m_width;
        case SizeUnit.Centimeters: return Dpi > 0 ? 2.54 * pixels / Dpi : m_width;
        // For pixels, a scale of 0 or less leaves the pixel count as it is.
        default: return ResolutionScale > 0 ? pixels / ResolutionScale : pixels;
      }
    }

    /// <summary>
    /// Expresses the preset's pixel size in the current unit. Callers announce Changed themselves;
    /// FromSettings needs no notification.
    /// </summary>
    void ApplyPreset()
    {
      var size = PresetSize(m_resolution_source);
      m_width = FromPixels(size.Width);
      m_height = FromPixels(size.Height);
      RaisePropertyChanged(nameof(Width));
      RaisePropertyChanged(nameof(Height));
    }

    void SizeFromViewport()
    {
      // Without a view or viewport the size stays as it is; otherwise a 1200 px wide viewport in
      // millimeters at 300 dpi becomes 101.6 mm.
      var viewport = View?.ActiveViewport;
      if (viewport == null)
        return;
      m_width = FromPixels(viewport.Size.Width);
      m_height = FromPixels(viewport.Size.Height);
      RaisePropertyChanged(nameof(Width));
      RaisePropertyChanged(nameof(Height));
    }

    void Changed()
    {
      RaisePropertyChanged(nameof(ResolutionInPixels));
      RaisePropertyChanged(nameof(BitmapSize));
      // ViewBitmap is announced only when Update is on, since reading it captures the view.
      if (Update)
        RaisePropertyChanged(nameof(ViewBitmap));
    }
  }
}
