/*
 * Mirrors the native edge continuity settings as bindable properties. Each backing field is read
 * from a native getter when the object is built, and each setter, once SetProperty reports a
 * change, pushes the new value to the native side and redraws every document. Continuity selects
 * which of the distance, tangency or curvature scales and labels Scale and ScaleName expose.
 * ConduitVisible inverts the native suppression flag for the document named by
 * DocumentSerialNumber, and the remaining methods clear edge pairs or turn the mode off.
 */
using Eto.Drawing;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.UI.EdgeContinuity
{
  class EdgeContinuityViewmodel : Rhino.UI.ViewModel
  {
    /// <summary>
    /// Field initializers run in textual order at construction, so every field is a snapshot of the
    /// native value at that moment and is not re-read afterwards.
    /// </summary>
    VisualAnalysisMode.EdgeContinuityMode m_continuity = UnsafeNativeMethods.CRhEdgeContinuity_Continuity();
    public int Density
    {
      get { return m_density; }
      set
      {
        if (SetProperty(value, ref m_density, nameof(Density)))
        {
          // Density follows the pattern shared by all setters here: native setter first, then a
          // redraw.
          UnsafeNativeMethods.CRhEdgeContinuity_SetDensity(m_density);
          RedrawViews();
        }
      }
    }
    int m_density = UnsafeNativeMethods.CRhEdgeContinuity_Density();
    public int Continuity
    {
      get { return (int)m_continuity; }
      set
      {
        // Values outside 0 to 2 are dropped before the cast to the enum.
        if (value < 0 || value > 2)
          return;

        if (SetProperty((VisualAnalysisMode.EdgeContinuityMode)value, ref m_continuity, nameof(Continuity)))
        {
          // Scale and ScaleName depend on the mode, so bindings to them are told to re-read after
          // a mode change.
          RaisePropertyChanged("Scale");
          RaisePropertyChanged("ScaleName");
          UnsafeNativeMethods.CRhEdgeContinuity_SetContinuity(m_continuity);
          RedrawViews();
        }
      }
    }
    /// <summary>
    /// The getter falls back to the curvature scale for any mode other than distance or tangency,
    /// while the setter ignores such modes. Example: in tangency mode, setting Scale to 2.0 goes
    /// through TangencyScale, which pushes it to the native side and redraws, and Scale then
    /// redraws once more.
    /// </summary>
    public double Scale
    {
      get
      {
        if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Distance)
          return DistanceScale;
        if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Tangency)
          return TangencyScale;
        return CurvatureScale;
      }
      set
      {
        if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Distance)
          DistanceScale = value;
        else if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Tangency)
          TangencyScale = value;
        else if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Curvature)
          CurvatureScale = value;
        else
          return;
        RedrawViews();
      }
    }
    string m_distance_scale_name = "Distance scale";
    string m_tangency_scale_name = "Tangency scale";
    string m_curvature_scale_name = "Curvature scale";
    public string ScaleName
    {
      get
      {
        if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Distance)
          return m_distance_scale_name;
        if (m_continuity == VisualAnalysisMode.EdgeContinuityMode.Tangency)
          return m_tangency_scale_name;
        return m_curvature_scale_name;
      }
    }
    /// <summary>
    /// No change notification is raised here, so the names should be set before the UI first reads
    /// ScaleName; otherwise the next Continuity change refreshes it.
    /// </summary>
    public void SetScaleNames(string dist_scale_name, string tan_scale_name, string crv_scale_name)
    {
      m_distance_scale_name = dist_scale_name;
      m_tangency_scale_name = tan_scale_name;
      m_curvature_scale_name = crv_scale_name;
    }
    public double DistanceScale
    {
      get { return m_distance_scale; }
      set
      {
        if (SetProperty(value, ref m_distance_scale, nameof(DistanceScale)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetDistanceScale(m_distance_scale);
          RedrawViews();
        }
      }
    }
    public double TangencyScale
    {
      get { return m_tangency_scale; }
      set
      {
        if (SetProperty(value, ref m_tangency_scale, nameof(TangencyScale)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetTangencyScale(m_tangency_scale);
          RedrawViews();
        }
      }
    }
    public double CurvatureScale
    {
      get { return m_curvature_scale; }
      set
      {
        if (SetProperty(value, ref m_curvature_scale, nameof(CurvatureScale)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetCurvatureScale(m_curvature_scale);
          RedrawViews();
        }
      }
    }
    /// <summary>
    /// Seeded from the native side like every other field, so the panel opens with the current
    /// native scales.
    /// </summary>
    double m_distance_scale = UnsafeNativeMethods.CRhEdgeContinuity_DistanceScale();
    double m_tangency_scale = UnsafeNativeMethods.CRhEdgeContinuity_TangencyScale();
    double m_curvature_scale = UnsafeNativeMethods.CRhEdgeContinuity_CurvatureScale();

    public double CurvatureTolerance
    {
      get { return m_crv_tolerance; }
      set
      {
        // The tolerances use the same pattern as the scales, each pushed to its own native setter.
        if (SetProperty(value, ref m_crv_tolerance, nameof(CurvatureTolerance)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetCurvatureTolerance(m_crv_tolerance);
          RedrawViews();
        }
      }
    }
    public double TangentTolerance
    {
      get { return m_tan_tolerance; }
      set
      {
        if (SetProperty(value, ref m_tan_tolerance, nameof(TangentTolerance)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetTangentTolerance(m_tan_tolerance);
          RedrawViews();
        }
      }
    }
    public double DistanceTolerance
    {
      get { return m_dist_tolerance; }
      set
      {
        if (SetProperty(value, ref m_dist_tolerance, nameof(DistanceTolerance)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetDistanceTolerance(m_dist_tolerance);
          RedrawViews();
        }
      }
    }

    double m_crv_tolerance = UnsafeNativeMethods.CRhEdgeContinuity_CurvatureTolerance();
    double m_tan_tolerance = UnsafeNativeMethods.CRhEdgeContinuity_TangentTolerance();
    double m_dist_tolerance = UnsafeNativeMethods.CRhEdgeContinuity_DistanceTolerance();

    public Color GoodColor
    {
      get { return m_good_color; }
      set
      {
        if (SetProperty(value, ref m_good_color, nameof(GoodColor)))
        {
          // Colors cross to the native side as packed ARGB integers and are rebuilt with
          // Color.FromArgb when read at construction.
          UnsafeNativeMethods.CRhEdgeContinuity_SetGoodHairColor(m_good_color.ToArgb());
          RedrawViews();
        }
      }
    }
    public Color BadColor
    {
      get { return m_bad_color; }
      set
      {
        if (SetProperty(value, ref m_bad_color, nameof(BadColor)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetBadHairColor(m_bad_color.ToArgb());
          RedrawViews();
        }
      }
    }
    public Color MaxColor
    {
      get { return m_max_color; }
      set
      {
        if (SetProperty(value, ref m_max_color, nameof(MaxColor)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetMaxHairColor(m_max_color.ToArgb());
          RedrawViews();
        }
      }
    }

    Color m_good_color = Color.FromArgb(UnsafeNativeMethods.CRhEdgeContinuity_GoodHairColor());
    Color m_bad_color = Color.FromArgb(UnsafeNativeMethods.CRhEdgeContinuity_BadHairColor());
    Color m_max_color = Color.FromArgb(UnsafeNativeMethods.CRhEdgeContinuity_MaxHairColor());

    public bool ShowDistance
    {
      get { return m_show_distance; }
      set
      {
        if (SetProperty(value, ref m_show_distance, nameof(ShowDistance)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetShowDistance(m_show_distance);
          RedrawViews();
        }
      }
    }
    public bool ShowTangency
    {
      get { return m_show_tangency; }
      set
      {
        if (SetProperty(value, ref m_show_tangency, nameof(ShowTangency)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetShowTangency(m_show_tangency);
          RedrawViews();
        }
      }
    }
    public bool ShowCurvature
    {
      get { return m_show_curvature; }
      set
      {
        if (SetProperty(value, ref m_show_curvature, nameof(ShowCurvature)))
        {
          UnsafeNativeMethods.CRhEdgeContinuity_SetShowCurvature(m_show_curvature);
          RedrawViews();
        }
      }
    }
    bool m_show_distance = UnsafeNativeMethods.CRhEdgeContinuity_ShowDistance();
    bool m_show_tangency = UnsafeNativeMethods.CRhEdgeContinuity_ShowTangency();
    bool m_show_curvature = UnsafeNativeMethods.CRhEdgeContinuity_ShowCurvature();

    public void RemoveAllEdgeContinuityPairs()
    {
      // Clears the native edge pairs and redraws; no property of this class changes.
      UnsafeNativeMethods.CRhEdgeContinuity_RemoveAllEdgeContinuityPairs();
      RedrawViews();
    }

    public void ModeOff()
    {
      // Turns the native mode off and redraws; cached field values stay as they were.
      UnsafeNativeMethods.CRhEdgeContinuity_Off();
      RedrawViews();
    }

    /// <summary>
    /// Defaults to 0 and should be set to the target document before ConduitVisible is used, since
    /// both its getter and setter pass it to the native calls.
    /// </summary>
    public uint DocumentSerialNumber { get; set; }

    /// <summary>
    /// Display state for edge continuity in the current document. Inverted representation of CRhinoVisualAnalysisMode.
    /// This is a bit awkward in event handling terms. In the GUI, turning edge continuity display back on should raise a changed event. We can do this with an explicit call to RaisePropertyChanged.
    /// </summary>
    public bool ConduitVisible
    {
      get { return !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEdgeContinuityDisplaySuppressed(DocumentSerialNumber); }
      set
      {
        // Assigning the value it already reads does nothing; otherwise the native flag is set to
        // the opposite and a change is raised.
        if (value == ConduitVisible)
          return;

        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEdgeContinuityDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    public void SyncConduitVisibleFromState()
    {
      // Lets bound controls re-read the getter after the native flag changed elsewhere.
      RaisePropertyChanged(nameof(ConduitVisible));
    }

    void RedrawViews()
    {
      // Redraws all documents, not only the one named by DocumentSerialNumber.
      AnalysisDisplayPanel.RedrawAllDocuments();
    }
  }
}
