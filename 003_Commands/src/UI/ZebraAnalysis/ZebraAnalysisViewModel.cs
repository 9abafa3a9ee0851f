/*
 * View models for Rhino's zebra stripe analysis display, each obtained per document through
 * FromDoc, which keeps one instance in the document's RuntimeData. ZebraAnalysisViewModel copies
 * four settings from ApplicationSettings into fields; its setters write each change back and
 * redraw every document. Zebra2AnalysisViewModel keeps almost no copy: most properties read the
 * iso draw effect from ApplicationSettings, change one value, write the effect back, redraw this
 * document's views and raise a change notification. Selecting one of its ZebraCannedMode presets
 * writes draw mode, band colors and gap size in one step, and ZebraModeProfile is a plain holder
 * of named values.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.UI.ZebraAnalysis
{
  /// <summary>
  /// Mirrors vertical stripes, iso curves, stripe color and stripe thickness in fields; each setter
  /// that accepts a change updates the field, persists it to
  /// ApplicationSettings.ZebraAnalysisSettings and redraws all documents.
  /// </summary>
  class ZebraAnalysisViewModel : ViewModel
  {
    /// <summary>
    /// Stored as an int rather than a bool: the constructor loads 1 or 0, and the setter persists
    /// value == 1, so any other nonzero value such as 2 is saved as false while the field keeps 2.
    /// </summary>
    int m_VerticalStripes;

    /// <summary>
    /// Returns null for a null document; otherwise the factory runs only when the document has no
    /// instance yet, and later calls return the stored one.
    /// </summary>
    public static ZebraAnalysisViewModel FromDoc(RhinoDoc doc)
    {
      return doc?.RuntimeData.GetValue(typeof(ZebraAnalysisViewModel), rhinoDoc => new ZebraAnalysisViewModel(rhinoDoc)) as ZebraAnalysisViewModel;
    }

    /// <summary>
    /// Leaves DocumentSerialNumber at zero and every field at its default instead of loading from
    /// settings.
    /// </summary>
    public ZebraAnalysisViewModel() { }

    private ZebraAnalysisViewModel(RhinoDoc doc)
    {
      // Only the serial number is kept, not the document, so AdjustMesh has to look the document
      // up again and can notice that it has been closed.
      DocumentSerialNumber = doc.RuntimeSerialNumber;
      m_VerticalStripes = ApplicationSettings.ZebraAnalysisSettings.VerticalStripes ? 1 : 0;
      m_showIsoCurves = ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves;
      m_StripeColor = ApplicationSettings.ZebraAnalysisSettings.StripeColor.ToEto();
      m_StripeThickness = ApplicationSettings.ZebraAnalysisSettings.StripeThickness;
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public uint DocumentSerialNumber { get; }

    public int VerticalStripes
    {
      get => m_VerticalStripes;
      set
      {
        // The body runs only when SetProperty reports a change; it then persists, notifies and
        // redraws.
        if (SetProperty(value, ref m_VerticalStripes))
        {
          m_VerticalStripes = value;
          ApplicationSettings.ZebraAnalysisSettings.VerticalStripes = m_VerticalStripes == 1;
          RaisePropertyChanged(nameof(VerticalStripes));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool ShowIsoCurves
    {
      get => m_showIsoCurves;
      set
      {
        if (SetProperty(value, ref m_showIsoCurves))
        {
          ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves = m_showIsoCurves = value;
          RaisePropertyChanged(nameof(ShowIsoCurves));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }


    public Eto.Drawing.Color StripeColor
    {
      get => m_StripeColor;
      set
      {
        if (SetProperty(value, ref m_StripeColor))
        {
          m_StripeColor = value;
          ApplicationSettings.ZebraAnalysisSettings.StripeColor = m_StripeColor.ToSystemDrawing();
          RaisePropertyChanged(nameof(StripeColor));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    Eto.Drawing.Color m_StripeColor;

    public int StripeThickness
    {
      get => m_StripeThickness;
      set
      {
        if (SetProperty(value, ref m_StripeThickness))
        {
          // Only thicknesses 0 through 6 are persisted; a value such as 7 or -1 is dropped with no
          // settings write, notification or redraw.
          if (0 <= value && 6 >= value)
          {
            ApplicationSettings.ZebraAnalysisSettings.StripeThickness = m_StripeThickness = value;
            RaisePropertyChanged(nameof(StripeThickness));
            AnalysisDisplayPanel.RedrawAllDocuments();
          }
        }
      }
    }

    int m_StripeThickness;

    bool m_showIsoCurves;
    /// <summary>
    /// Resolves the document from its serial number, returns quietly if it no longer exists, then
    /// rebuilds the analysis meshes for the zebra stripe analysis mode.
    /// </summary>
    public void AdjustMesh()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      if (null == doc)
      {
        return;
      }
      var id = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
      VisualAnalysisMode.AdjustAnalysisMeshes(doc, id);
    }
  }


  /// <summary>
  /// Immutable preset of a display name, base draw mode, band colors and gap size used by
  /// Zebra2AnalysisViewModel.
  /// </summary>
  class ZebraCannedMode
  {
    readonly string _name;
    readonly IsoDrawMode _mode;
    readonly System.Drawing.Color[] _colors;
    readonly double _gapSize;

    public ZebraCannedMode(string name, IsoDrawMode drawMode, System.Drawing.Color[] colors, double gapSize)
    {
      _name = name;
      _mode = drawMode;
      // A null color array becomes a single white band, so Colors is never null and applying a
      // preset always sets at least one band color.
      if (colors == null)
        _colors = new System.Drawing.Color[] { System.Drawing.Color.White };
      else
        _colors = colors;
      _gapSize = gapSize;
    }

    public string Name => _name;

    /// <summary>
    /// With staticDirection true, maps the preset's mode to its fixed-direction counterpart, e.g.
    /// Stripes becomes FloodLine, Grid becomes StaticGrid, Dot becomes StaticDot and PointLight
    /// becomes StaticPointLight. Modes not listed, and every mode when staticDirection is false,
    /// are returned unchanged.
    /// </summary>
    public IsoDrawMode DrawMode(bool staticDirection)
    {
      if (staticDirection)
      {
        switch (_mode)
        {
          case IsoDrawMode.AbsoluteUniform:
            return IsoDrawMode.AbsoluteUniform;
          case IsoDrawMode.FloodLine:
          case IsoDrawMode.Slit:
          case IsoDrawMode.Stripes:
          case IsoDrawMode.Stream:
            return IsoDrawMode.FloodLine;
          case IsoDrawMode.Grid:
            return IsoDrawMode.StaticGrid;
          case IsoDrawMode.Dot:
            return IsoDrawMode.StaticDot;
          case IsoDrawMode.StaticPointLight:
          case IsoDrawMode.PointLight:
            return IsoDrawMode.StaticPointLight;
          case IsoDrawMode.Laser:
            return IsoDrawMode.Laser;
          case IsoDrawMode.VertSoapBubble:
          case IsoDrawMode.VertAxisCaustics:
            return IsoDrawMode.VertSoapBubble;
          default:
            break;
        }
      }
      return _mode;
    }
    public System.Drawing.Color[] Colors => _colors;
    public double GapSize => _gapSize;
  }

  /// <summary>
  /// Edits the shared iso draw effect in ApplicationSettings for one document; only the selected
  /// preset, the static direction flag and IsNotPointLight are held here.
  /// </summary>
  class Zebra2AnalysisViewModel : ViewModel
  {
    RhinoDoc _doc;
    ZebraCannedMode[] _cannedModes;
    ZebraCannedMode _selectedMode;
    bool _useStaticDirections;

    /// <summary>
    /// Recomputed only in the SelectedModeIndex setter, from the effective draw mode written to the
    /// effect.
    /// </summary>
    public bool IsNotPointLight { get; private set; } = true;

    public static Zebra2AnalysisViewModel FromDoc(RhinoDoc doc)
    {
      return doc?.RuntimeData.GetValue(typeof(Zebra2AnalysisViewModel), rhinoDoc => new Zebra2AnalysisViewModel(rhinoDoc)) as Zebra2AnalysisViewModel;
    }

    /// <summary>
    /// Builds five presets and selects the first one without writing it to settings, so the stored
    /// effect stays as it was until a preset is applied.
    /// </summary>
    public Zebra2AnalysisViewModel(RhinoDoc doc)
    {
      _doc = doc;

      string stripes = Localization.LocalizeString("Stripes", 3238);
      string radial = Localization.LocalizeString("Radial", 3239);
      string grid = Localization.LocalizeString("Grid", 3240);
      string dots = Localization.LocalizeString("Dots", 3241);
      string rainbow = Localization.LocalizeString("Rainbow", 3242);

      // Seven opaque band colors for the Rainbow preset, which draws them as Stripes with a narrow
      // 0.08 gap.
      System.Drawing.Color[] rainbowColors = new System.Drawing.Color[7];
      rainbowColors[0] = System.Drawing.Color.FromArgb(255, 235, 48, 0);
      rainbowColors[1] = System.Drawing.Color.FromArgb(255, 249, 114, 29);
      rainbowColors[2] = System.Drawing.Color.FromArgb(255, 252, 223, 59);
      rainbowColors[3] = System.Drawing.Color.FromArgb(255, 149, 252, 11);
      rainbowColors[4] = System.Drawing.Color.FromArgb(255, 47, 190, 244);
      rainbowColors[5] = System.Drawing.Color.FromArgb(255, 49, 106, 237);
      rainbowColors[6] = System.Drawing.Color.FromArgb(255, 155, 55, 192);

      _cannedModes = new ZebraCannedMode[]
      {
        new ZebraCannedMode(stripes, IsoDrawMode.Stripes, null, 0.5),
        new ZebraCannedMode(radial, IsoDrawMode.PointLight, null, 0.5),
        new ZebraCannedMode(grid, IsoDrawMode.Grid, null, 0.8),
        new ZebraCannedMode(dots, IsoDrawMode.Dot, null, 0.3),
        new ZebraCannedMode(rainbow, IsoDrawMode.Stripes, rainbowColors, 0.08)
      };

      _selectedMode = _cannedModes[0];
    }

    public RhinoDoc Document
    {
      get { return _doc; }
    }

    public void AdjustMesh()
    {
      if (null == _doc)
        return;
      var id = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
      VisualAnalysisMode.AdjustAnalysisMeshes(_doc, id);
    }

    public ZebraCannedMode[] CannedModes
    {
      get { return _cannedModes; }
    }

    /// <summary>
    /// Finds the selected preset by reference in CannedModes; returns -1 when nothing is selected
    /// or the selection is not one of the presets.
    /// </summary>
    public int SelectedModeIndex
    {
      get
      {
        for (int i = 0; i < _cannedModes.Length; i++)
        {
          if (((object)_cannedModes[i]) == ((object)_selectedMode))
            return i;
        }
        return -1;
      }
      set
      {
        // Reselecting the current index does nothing; an index outside 0 to 4 throws when the
        // array is indexed.
        if (value != SelectedModeIndex)
        {
          _selectedMode = _cannedModes[value];

          // A preset whose static mapping is Laser forces static directions on and points the
          // direction along the x axis; every other preset switches static directions off.
          if (_selectedMode.DrawMode(true) == IsoDrawMode.Laser)
          {
            // This setter already writes the new preset's draw mode and redraws, because
            // _selectedMode was assigned just above; the lines below then write the complete
            // preset.
            UseStaticDirections = true;
            Direction = new Vector3d(1, 0, 0);
          }
          else
          {
            UseStaticDirections = false;
          }

          var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
          effect.DrawMode = _selectedMode.DrawMode(_useStaticDirections);
          // Compared with the effective mode, so the Radial preset gives false with static
          // directions off but true with them on, because it then maps to StaticPointLight.
          IsNotPointLight = effect.DrawMode != IsoDrawMode.PointLight;
          var colors = _selectedMode.Colors;
          // The band count follows the preset: 1 for the presets with one white band, 7 for
          // Rainbow.
          effect.UsedBandColorCount = colors.Length;
          for (int i = 0; i < colors.Length; i++)
            effect.SetBandColor(i, colors[i]);
          effect.GapSize = _selectedMode.GapSize;
          // Draw mode, band colors, count and gap size all go back to settings in this one
          // SetIsoDrawEffect call, followed by a single redraw.
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();

          RaisePropertyChanged(nameof(SelectedModeIndex));
          RaisePropertyChanged(nameof(StripeSize)); // manually fire off the change as this is an artificial property based on 1.0 - GapSize
          RaisePropertyChanged(nameof(IsNotPointLight));
        }
      }
    }

    /// <summary>
    /// The draw mode the selected preset resolves to under the current static direction flag.
    /// </summary>
    public IsoDrawMode CurrentIsoDrawMode()
    {
      return _selectedMode.DrawMode(UseStaticDirections);
    }

    /// <summary>
    /// Clearing the selection makes the getter return -1, so the setter's change test always passes
    /// and the preset is applied again even when the index is unchanged.
    /// </summary>
    public void SetCannedMode(int index)
    {
      _selectedMode = null;
      SelectedModeIndex = index;
    }

    /// <summary>
    /// Reads straight from settings with no local field, so it reflects changes made anywhere else.
    /// </summary>
    public bool ShowIsoCurves
    {
      get { return ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves; }
      set
      {
        if (value != ShowIsoCurves)
        {
          ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves = value;
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(ShowIsoCurves));
        }
      }
    }

    /// <summary>
    /// The flag lives only in this object; a change rewrites just the effect's draw mode from the
    /// selected preset and leaves colors and gap alone.
    /// </summary>
    public bool UseStaticDirections
    {
      get { return _useStaticDirections; }
      set
      {
        if (value != _useStaticDirections)
        {
          _useStaticDirections = value;

          var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
          effect.DrawMode = _selectedMode.DrawMode(_useStaticDirections);
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);

          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(UseStaticDirections));
        }
      }
    }

    /// <summary>
    /// The new value is compared with the stored frequency and written unchanged, with no range
    /// check.
    /// </summary>
    public int Frequency
    {
      get
      {
        return ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().Frequency;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (effect.Frequency != value)
        {
          effect.Frequency = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(Frequency));
        }
      }
    }

    /// <summary>
    /// The effect stores radians, so 90 degrees is written as about 1.5708 and changes are compared
    /// in radians within CompareEpsilon.
    /// </summary>
    public double RotationDegrees
    {
      get
      {
        return RhinoMath.ToDegrees(ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().RotationRadians);
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        double newValue = RhinoMath.ToRadians(value);
        if (!RhinoMath.EpsilonEquals(newValue, effect.RotationRadians, CompareEpsilon))
        {
          effect.RotationRadians = newValue;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(RotationDegrees));
        }
      }
    }

    /// <summary>
    /// Not stored itself: it is 1 - GapSize, so the Grid preset's gap of 0.8 reads as 0.2, and
    /// setting 0.7 stores a gap of 0.3.
    /// </summary>
    public double StripeSize
    {
      get
      {
        return 1.0 - ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().GapSize;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        double newValue = 1.0 - value;
        if (!RhinoMath.EpsilonEquals(newValue, effect.GapSize, CompareEpsilon))
        {
          effect.GapSize = newValue;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(StripeSize));
        }
      }
    }

    /// <summary>
    /// Skipped when the new falloff is within CompareEpsilon of the stored one.
    /// </summary>
    public double Falloff
    {
      get
      {
        return ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().Falloff;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (!RhinoMath.EpsilonEquals(value, effect.Falloff, CompareEpsilon))
        {
          effect.Falloff = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(Falloff));
        }
      }
    }

    /// <summary>
    /// Vector3d.EpsilonEquals compares each component within CompareEpsilon, so tiny edits cause no
    /// write or redraw.
    /// </summary>
    public Vector3d Direction
    {
      get
      {
        return ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().Direction;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (!value.EpsilonEquals(effect.Direction, CompareEpsilon))
        {
          effect.Direction = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(Direction));
        }
      }
    }

    /// <summary>
    /// Same epsilon test as Direction, applied to the stored point.
    /// </summary>
    public Point3d Point
    {
      get
      {
        return ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect().Point;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (!value.EpsilonEquals(effect.Point, CompareEpsilon))
        {
          effect.Point = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(Point));
        }
      }
    }

    /// <summary>
    /// Fills all ten slots in order and sets unused slots to black. For 3 colors, Color0 to Color2
    /// take them, Color3 to Color9 become black and UsedColorCount becomes 3; more than ten colors
    /// set only ten slots, but the count still takes the full length. Each slot that changes writes
    /// settings and redraws separately.
    /// </summary>
    public void SetBandColors(Eto.Drawing.Color[] colors)
    {
      int count = colors.Length;
      Color0 = count > 0 ? colors[0] : Eto.Drawing.Colors.Black;
      Color1 = count > 1 ? colors[1] : Eto.Drawing.Colors.Black;
      Color2 = count > 2 ? colors[2] : Eto.Drawing.Colors.Black;
      Color3 = count > 3 ? colors[3] : Eto.Drawing.Colors.Black;
      Color4 = count > 4 ? colors[4] : Eto.Drawing.Colors.Black;
      Color5 = count > 5 ? colors[5] : Eto.Drawing.Colors.Black;
      Color6 = count > 6 ? colors[6] : Eto.Drawing.Colors.Black;
      Color7 = count > 7 ? colors[7] : Eto.Drawing.Colors.Black;
      Color8 = count > 8 ? colors[8] : Eto.Drawing.Colors.Black;
      Color9 = count > 9 ? colors[9] : Eto.Drawing.Colors.Black;
      UsedColorCount = count;
    }

    /// <summary>
    /// How many band slots the effect uses, starting from slot 0.
    /// </summary>
    public int UsedColorCount
    {
      get
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        return effect.UsedBandColorCount;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (effect.UsedBandColorCount != value)
        {
          effect.UsedBandColorCount = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(UsedColorCount));
        }
      }
    }

    Eto.Drawing.Color GetBandColor(int which)
    {
      var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
      return effect.GetBandColor(which).ToEto();
    }

    /// <summary>
    /// CallerMemberName supplies the calling property's name, e.g. "Color3", so the notification
    /// matches the bound property. The color is compared after conversion to Eto, and nothing is
    /// written when it is equal.
    /// </summary>
    void SetBandColor(int which, Eto.Drawing.Color color, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
    {
      var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
      if (effect.GetBandColor(which).ToEto() != color)
      {
        effect.SetBandColor(which, color.ToSystemDrawing());
        ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
        RaisePropertyChanged(propertyName);
        _doc.Views.Redraw();
      }
    }

    /// <summary>
    /// Color0 to Color9 each map one band slot, 0 to 9, through GetBandColor and SetBandColor.
    /// </summary>
    public Eto.Drawing.Color Color0
    {
      get { return GetBandColor(0); }
      set { SetBandColor(0, value); }
    }
    public Eto.Drawing.Color Color1
    {
      get { return GetBandColor(1); }
      set { SetBandColor(1, value); }
    }
    public Eto.Drawing.Color Color2
    {
      get { return GetBandColor(2); }
      set { SetBandColor(2, value); }
    }
    public Eto.Drawing.Color Color3
    {
      get { return GetBandColor(3); }
      set { SetBandColor(3, value); }
    }
    public Eto.Drawing.Color Color4
    {
      get { return GetBandColor(4); }
      set { SetBandColor(4, value); }
    }
    public Eto.Drawing.Color Color5
    {
      get { return GetBandColor(5); }
      set { SetBandColor(5, value); }
    }
    public Eto.Drawing.Color Color6
    {
      get { return GetBandColor(6); }
      set { SetBandColor(6, value); }
    }
    public Eto.Drawing.Color Color7
    {
      get { return GetBandColor(7); }
      set { SetBandColor(7, value); }
    }
    public Eto.Drawing.Color Color8
    {
      get { return GetBandColor(8); }
      set { SetBandColor(8, value); }
    }
    public Eto.Drawing.Color Color9
    {
      get { return GetBandColor(9); }
      set { SetBandColor(9, value); }
    }
    /// <summary>
    /// The gap color is converted between Eto and System.Drawing on each read and write.
    /// </summary>
    public Eto.Drawing.Color ColorGap
    {
      get
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        return effect.GapColor.ToEto();
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (effect.GapColor.ToEto() != value)
        {
          effect.GapColor = value.ToSystemDrawing();
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(ColorGap));
        }
      }
    }

    /// <summary>
    /// Skips the write and redraw when the flag already matches.
    /// </summary>
    public bool DiscardGap
    {
      get
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        return effect.DiscardGap;
      }
      set
      {
        var effect = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
        if (effect.DiscardGap != value)
        {
          effect.DiscardGap = value;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(effect);
          _doc.Views.Redraw();
          RaisePropertyChanged(nameof(DiscardGap));
        }
      }
    }

    /// <summary>
    /// The state lives in native per-document data keyed by the runtime serial number, not in
    /// ApplicationSettings; the property is the inverse of the suppression flag.
    /// </summary>
    public bool ConduitVisible
    {
      get
      {
        // We prefer to turn off the conduit instead of turning off the analysis mode.
        // This will cause all the pipeline to cull all calculations that relates to stripe display which will speed up performance.
        // Turning off the analysis mode will have the opposite effect.
        // It will keep all the pipeline rebuilding chain going and will almost take the same time as if it we turned the mode bac on.
        return !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetZebraDisplaySuppressed(_doc.RuntimeSerialNumber);
      }
      set
      {
        if (value != ConduitVisible)
        {
          // We use the opposite of value for the suppression bit as the conduit mustbe enabled to display the zebra stripes.
          UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetZebraDisplaySuppressed(_doc.RuntimeSerialNumber, !value);
          RaisePropertyChanged(nameof(ConduitVisible));
        }
      }
    }

    /// <summary>
    /// The getter has no field to compare with, so this notification makes bindings read the native
    /// flag again after it was changed elsewhere.
    /// </summary>
    public void SyncConduitVisibleFromState()
    {
      RaisePropertyChanged(nameof(ConduitVisible));
    }
  }

  /// <summary>
  /// Plain property bag with names matching Zebra2AnalysisViewModel properties, but with only seven
  /// band colors, Color0 to Color6.
  /// </summary>
  class ZebraModeProfile
  {
    public int Frequency { get; set; }
    public double StripeSize { get; set; }
    public double RotationDegrees { get; set; }
    public Eto.Drawing.Color ColorGap { get; set; }
    public Eto.Drawing.Color Color0 { get; set; }
    public Eto.Drawing.Color Color1 { get; set; }
    public Eto.Drawing.Color Color2 { get; set; }
    public Eto.Drawing.Color Color3 { get; set; }
    public Eto.Drawing.Color Color4 { get; set; }
    public Eto.Drawing.Color Color5 { get; set; }
    public Eto.Drawing.Color Color6 { get; set; }
    public bool ShowIsoCurves { get; set; }
    public bool UseStaticDirections { get; set; }
    public bool DiscardGap { get; set; }
    public double Falloff { get; set; }
    public Vector3d Direction { get; set; }
    public Point3d Point { get; set; }
  }
}
