/*
 * Mirrors the application-wide curvature graph settings as bindable properties for the panel.
 * Update copies each setting into its backing field, raises a notification only for values that
 * differ, and redraws all documents once if anything changed. Each setter works the other way: it
 * writes the new value into the settings and redraws, with m_bProcessRhinoEvents cleared meanwhile
 * so that an Update call during the write returns at once. ConduitVisible has no backing field and
 * reads or writes the native suppression flag for DocumentSerialNumber.
 */
using Eto.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.UI.CurvatureGraphAnalysis
{
  public class CurvatureGraphAnalysisViewModel : ViewModel
  {
    private int m_HairScale;
    public bool m_ShowSrfuHair;
    private bool m_ShowSrfvHair;
    private int m_HairDensity;
    private int m_WireDensity;
    private Color m_CurveHairColor;
    private Color m_SrfuHairHairColor;
    private Color m_SrfvHairHairColor;

    /// <summary>
    /// Converts a settings color to an Eto color so it can be compared with the backing fields.
    /// </summary>
    private Color SystemToEto(System.Drawing.Color color)
    {
      return color.ToEto();
    }

    private System.Drawing.Color EtoToSystem(Color color)
    {
      return color.ToSystemDrawing();
    }

    /// <summary>
    /// While false, Update returns immediately; the setters clear it only for the span of their own
    /// write and redraw.
    /// </summary>
    bool m_bProcessRhinoEvents = true;

    public CurvatureGraphAnalysisViewModel()
    {
      // The fields start at zero, false and default colors, so any setting with a different value
      // raises a notification here and triggers a redraw.
      Update();
    }

    /// <summary>
    /// The document runtime serial number associated with the panel.
    /// On a panel this is set by PanelShown.
    /// The default value 0 is inert for global "suppress graph"
    /// </summary>
    public uint DocumentSerialNumber { get; set; }

    public void Update()
    {
      if (!m_bProcessRhinoEvents)
        return;

      // Changes are gathered into one flag so that several changed settings cause a single redraw.
      var bChanged = false;

      if (m_HairScale != Rhino.ApplicationSettings.CurvatureGraphSettings.HairScale)
      {
        m_HairScale = Rhino.ApplicationSettings.CurvatureGraphSettings.HairScale;
        RaisePropertyChanged(nameof(HairScale));

        bChanged = true;
      }

      if (m_ShowSrfuHair != Rhino.ApplicationSettings.CurvatureGraphSettings.SrfUHair)
      {
        m_ShowSrfuHair = Rhino.ApplicationSettings.CurvatureGraphSettings.SrfUHair;
        RaisePropertyChanged(nameof(ShowSrfuHair));

        bChanged = true;
      }

      if (m_ShowSrfvHair != Rhino.ApplicationSettings.CurvatureGraphSettings.SrfVHair)
      {
        m_ShowSrfvHair = Rhino.ApplicationSettings.CurvatureGraphSettings.SrfVHair;
        RaisePropertyChanged(nameof(ShowSrfvHair));

        bChanged = true;
      }

      if (m_HairDensity != Rhino.ApplicationSettings.CurvatureGraphSettings.HairDensity)
      {
        m_HairDensity = Rhino.ApplicationSettings.CurvatureGraphSettings.HairDensity;
        RaisePropertyChanged(nameof(HairDensity));

        bChanged = true;
      }

      // WireDensity reads and writes the SampleDensity setting.
      if (m_WireDensity != Rhino.ApplicationSettings.CurvatureGraphSettings.SampleDensity)
      {
        m_WireDensity = Rhino.ApplicationSettings.CurvatureGraphSettings.SampleDensity;
        RaisePropertyChanged(nameof(WireDensity));

        bChanged = true;
      }

      // Colors are compared after conversion to Eto, the same form the backing fields hold.
      var col = SystemToEto(Rhino.ApplicationSettings.CurvatureGraphSettings.CurveHairColor);
      if (m_CurveHairColor != col)
      {
        m_CurveHairColor = col;
        RaisePropertyChanged(nameof(CurveHairColor));

        bChanged = true;
      }

      col = SystemToEto(Rhino.ApplicationSettings.CurvatureGraphSettings.SurfaceUHairColor);
      if (m_SrfuHairHairColor != col)
      {
        m_SrfuHairHairColor = col;
        RaisePropertyChanged(nameof(SrfuHairHairColor));

        bChanged = true;
      }

      col = SystemToEto(Rhino.ApplicationSettings.CurvatureGraphSettings.SurfaceVHairColor);
      if (m_SrfvHairHairColor != col)
      {
        m_SrfvHairHairColor = col;
        RaisePropertyChanged(nameof(SrfvHairHairColor));

        bChanged = true;
      }

      if (bChanged)
        AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public int HairScale
    {
      get { return m_HairScale; }
      set
      {
        // Nothing is written or redrawn unless SetProperty reports a change, so assigning the same
        // value again costs nothing.
        if (SetProperty(value, ref m_HairScale))
        {
          // The flag is cleared before the write, so any Update reached through the settings
          // change returns without re-reading values this setter already holds.
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.HairScale = m_HairScale;

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public bool ShowSrfuHair
    {
      get { return m_ShowSrfuHair; }
      set
      {
        if (SetProperty(value, ref m_ShowSrfuHair))
        {
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.SrfUHair = m_ShowSrfuHair;

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public bool ShowSrfvHair
    {
      get { return m_ShowSrfvHair; }
      set
      {
        if (SetProperty(value, ref m_ShowSrfvHair))
        {
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.SrfVHair = m_ShowSrfvHair;

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public int HairDensity
    {
      get { return m_HairDensity; }
      set
      {
        if (SetProperty(value, ref m_HairDensity))
        {
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.HairDensity = m_HairDensity;

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public int WireDensity
    {
      get { return m_WireDensity; }
      set
      {
        if (SetProperty(value, ref m_WireDensity))
        {
          m_bProcessRhinoEvents = false;
          // Stores into SampleDensity, the same setting that Update reads back into WireDensity.
          Rhino.ApplicationSettings.CurvatureGraphSettings.SampleDensity = m_WireDensity;

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public Color CurveHairColor
    {
      get { return m_CurveHairColor; }
      set
      {
        if (SetProperty(value, ref m_CurveHairColor))
        {
          m_bProcessRhinoEvents = false;
          // Converted back to System.Drawing, the form the settings store.
          Rhino.ApplicationSettings.CurvatureGraphSettings.CurveHairColor = EtoToSystem(m_CurveHairColor);

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public Color SrfuHairHairColor
    {
      get { return m_SrfuHairHairColor; }
      set
      {
        if (SetProperty(value, ref m_SrfuHairHairColor))
        {
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.SurfaceUHairColor = EtoToSystem(m_SrfuHairHairColor);

          AnalysisDisplayPanel.RedrawAllDocuments();
          m_bProcessRhinoEvents = true;
        }
      }
    }

    public Color SrfvHairHairColor
    {
      get { return m_SrfvHairHairColor; }
      set
      {
        if (SetProperty(value, ref m_SrfvHairHairColor))
        {
          m_bProcessRhinoEvents = false;
          Rhino.ApplicationSettings.CurvatureGraphSettings.SurfaceVHairColor = EtoToSystem(m_SrfvHairHairColor);

          AnalysisDisplayPanel.RedrawAllDocuments();

          m_bProcessRhinoEvents = true;
        }
      }
    }

    public bool ConduitVisible
    {
      get
      {
        // True when curvature graph display is enabled (not suppressed)
        return !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetCurvatureGraphDisplaySuppressed(DocumentSerialNumber);
      }
      set
      {
        // Comparing with the current native state avoids a native call and a notification when
        // nothing changes. The notification is raised by hand because there is no field for
        // SetProperty to use.
        if (value == ConduitVisible)
          return;

        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetCurvatureGraphDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    /// <summary>
    /// Notify the panel that Find-state was changed outside the panel
    /// </summary>
    public void SyncConduitVisibleFromState()
    {
      // The getter queries native state on every read, so this notification is enough for bindings
      // to pick up a change made elsewhere.
      RaisePropertyChanged(nameof(ConduitVisible));
    }
  }
}
