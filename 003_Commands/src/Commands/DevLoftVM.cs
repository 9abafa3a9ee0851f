/*
 * A view model that drives a developable loft between two rails: it turns the input curves into
 * NURBS rails (reversed when a flip flag is set), hands them to a DevLoft that keeps the fixed and
 * generated rulings, and sweeps a Brep through those rulings on demand. Surfaces and
 * curvature-analysis meshes are cached and rebuilt lazily; every edit that changes rails, rulings,
 * spacing or density calls ResetSurfaces, so the next read of Surfaces or Meshes regenerates them.
 * Views of the document found by runtime serial number are redrawn after visible edits.
 */
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Commands.Commands
{
  public class DevLoftVM : ViewModel
  {
    Curve m_input_curve0 = null;
    Curve m_input_curve1 = null;
    public DevLoftVM(uint doc_rsn)
    {
      m_doc_rsn = doc_rsn;
      m_loft = new DevLoft();
    }

    public DevLoftVM()
    {
      m_doc_rsn = 0;
      m_loft = new DevLoft();
    }

    public int AddedCount
    {
      get { return m_ruling_undo_idx.Count; }
    }
    /// <summary>
    /// Returns the most recently recorded fixed-ruling index and removes it from the list, or -1
    /// when nothing is recorded.
    /// </summary>
    public int PopAddedRuling()
    {
      int added = -1;
      if (m_ruling_undo_idx.Count > 0)
      {
        added = m_ruling_undo_idx[m_ruling_undo_idx.Count - 1];
        m_ruling_undo_idx.RemoveAt(m_ruling_undo_idx.Count - 1);
      }
      return added;
    }

    /// <summary>
    /// Only non-negative results from DevLoft.AddFixedRuling are pushed onto the undo list; a
    /// rejected point (-1) still clears the cached surfaces and redraws.
    /// </summary>
    public void AddFixedRuling(double t0, double t1)
    {
      int index = -1;
      if (m_loft != null)
      {
        index = m_loft.AddFixedRuling(t0, t1);
        ResetSurfaces();
        Document?.Views?.Redraw();
        if (index >= 0)
          m_ruling_undo_idx.Add(index);
      }
    }
    public void SetFixedRuling(int idx, double t0, double t1)
    {
      if(m_loft != null)
        m_loft.SetFixedRuling(idx, t0, t1);
      ResetSurfaces();
      Document?.Views?.Redraw();
    }

    /// <summary>
    /// Values below 2 are ignored here, although DevLoft itself would accept 1; an accepted change
    /// clears both the loft's rulings and the cached surfaces.
    /// </summary>
    public int RulingDensity
    {
      get { return m_loft.Density; }
      set
      {
        if (value == m_loft.Density) return;
        if (value < 2) return;
        m_loft.Density = value;
        ResetSurfaces();
      }
    }
    public List<Point2d> Rulings
    {
      get
      {
        if (Rail0 == null || Rail1 == null)
          return null;
        return m_loft.Rulings;
      }
    }
    public List<Point2d> FixedRulings
    {
      get
      {
        if (m_loft == null)
          return null;
        return m_loft.FixedRulings;
      }
    }

    /// <summary>
    /// The current rulings are passed by ref to DevelopableSrf.UntwistRulings; when it reports
    /// success, the list it hands back replaces the loft's rulings, and DevLoft ignores lists of
    /// two or fewer entries.
    /// </summary>
    public void UntwistRulings()
    {
      IEnumerable<Point2d> rulings = this.Rulings;
      if (DevelopableSrf.UntwistRulings(Rail0, Rail1, ref rulings))
      {
        m_loft.ReplaceRulings(rulings.ToList());
        ResetSurfaces();
        Document?.Views?.Redraw();
      }
      
    }

    /// <summary>
    /// Maps the integer to the DevLoft enum, so 0 selects Params and 1 selects Lengths.
    /// </summary>
    public int SpacingIndex
    {
      set
      {
        if ((int)SpacingType == value)
          return;
        SpacingType = (DevLoft.SpacingType)value;
      }
      get
      {
        return (int)SpacingType;
      }
    }
    public DevLoft.SpacingType SpacingType
    {
      set
      {
        if (m_loft.Spacing == value)
          return;
        m_loft.Spacing = value;
        ResetSurfaces();
      }
      get
      {
        return m_loft.Spacing;
      }
    }
    
    /// <summary>
    /// Builds the rail lazily from the input curve and flip flag; with no input curve the rail
    /// stays null, and Rulings then returns null.
    /// </summary>
    public NurbsCurve Rail0
    {
      get
      {
        if (m_loft.Rail0 == null)
          m_loft.Rail0 = GetRailCurve(m_input_curve0, m_b_flip0);
        return m_loft.Rail0;
      }
    }
    public NurbsCurve Rail1
    {
      get
      {
        if (m_loft.Rail1 == null)
          m_loft.Rail1 = GetRailCurve(m_input_curve1, m_b_flip1);
        return m_loft.Rail1;
      }
    }
    /// <summary>
    /// Converts to NURBS before reversing, so the flip acts on the rail and not on the caller's
    /// input curve.
    /// </summary>
    NurbsCurve GetRailCurve(Rhino.Geometry.Curve input_curve, bool flip)
    {
      NurbsCurve rail = null;

      if (input_curve != null)
      {
        rail = input_curve.ToNurbsCurve();

        if (flip)
        {
          rail.Reverse();
        }
      }

      return rail;
    }
    bool m_b_flip0 = false;
    bool m_b_flip1 = false;
    public bool Flip0
    {
      get
      {
        return m_b_flip0;
      }
      set
      {
        if (value == m_b_flip0)
          return;
        // Changing a flip clears the cached rail and surfaces, so the rail is rebuilt on next use.
        m_b_flip0 = value;
        m_loft.Rail0 = null;
        ResetSurfaces();
      }
    }
    public bool Flip1
    {
      get
      {
        return m_b_flip1;
      }
      set
      {
        if (value == m_b_flip1)
          return;
        m_b_flip1 = value;
        m_loft.Rail1 = null;
        ResetSurfaces();
      }
    }
    /// <summary>
    /// Clearing the loft's rail makes the next Rail0 read rebuild it from the new curve; DevLoft
    /// also drops its generated rulings when a rail changes.
    /// </summary>
    public Rhino.Geometry.Curve InputCurve0
    {
      set
      {
        if (m_input_curve0 == value)
          return;
        m_input_curve0 = value;
        m_loft.Rail0 = null;
        Document?.Views?.Redraw();
      }
    }
    public Rhino.Geometry.Curve InputCurve1
    {
      set
      {
        if (m_input_curve1 == value)
          return;
        m_input_curve1 = value;
        m_loft.Rail1 = null;
        Document?.Views?.Redraw();
      }
    }
    /// <summary>
    /// A fresh DevLoft discards fixed rulings, density and spacing along with both rails; the flip
    /// flags are kept.
    /// </summary>
    public void ClearRails()
    {
      m_input_curve0 = null;
      m_input_curve1 = null;
      m_loft = new DevLoft();
      ResetSurfaces();
      Document?.Views?.Redraw();
    }
    uint m_doc_rsn;
    Rhino.Geometry.Brep[] m_surfaces = null;
    Rhino.Geometry.Mesh[] m_meshes = null;

    List<int> m_ruling_undo_idx = new List<int>();
    DevLoft m_loft = new DevLoft();
    CurvatureAnalysisSettingsState m_curvature_settings = CurvatureAnalysisSettings.GetCurrentState();

    public RhinoDoc Document
    {
      get { return RhinoDoc.FromRuntimeSerialNumber(m_doc_rsn); }
    }
    public CurvatureAnalysisSettingsState CurvatureSettings
    {
      set
      {
        if (m_curvature_settings == value)
          return;

        m_curvature_settings = value;
      }
      get
      {
        return m_curvature_settings;
      }
    }
    bool autorange = true;
    public Rhino.Geometry.Brep[] Surfaces
    {
      get
      {
        if (m_surfaces == null || m_surfaces.Count() == 0)
          CreateSurfaces();
        return m_surfaces;
      }
    }
    /// <summary>
    /// Builds curvature-analysis meshes for every surface and appends them into one array; the
    /// meshing parameters come from this document, else the active document, else the default
    /// analysis mesh.
    /// </summary>
    public Rhino.Geometry.Mesh[] Meshes
    {
      get
      {
        if (m_meshes == null || m_meshes.Count() == 0)
        {
          if (Surfaces != null)
          {
            RhinoDoc doc = Document ?? RhinoDoc.ActiveDoc;
            Rhino.Geometry.MeshingParameters meshing_params = doc?.GetAnalysisMeshingParameters();
            if (null == meshing_params)
              meshing_params = Rhino.Geometry.MeshingParameters.DefaultAnalysisMesh;

            for (int si = 0; si < Surfaces.Count(); si++)
            {
              Mesh[] acms = Rhino.Geometry.Brep.CreateCurvatureAnalysisMesh(Surfaces[si], m_curvature_settings, meshing_params);
              if (m_meshes == null)
                m_meshes = acms;
              else
                m_meshes = m_meshes.Concat(acms).ToArray();
            }
            // The auto range is computed only on the first mesh build of this view model and
            // written back into the stored curvature settings.
            if (autorange)
            {
              CurvatureAnalysisSettings.CalculateCurvatureAutoRange(m_meshes, ref m_curvature_settings);
              autorange = false;
            }
          }
        }
        return m_meshes;
      }
    }

    /// <summary>
    /// Sweeps one Brep through a straight line for each ruling, from its point on rail 0 to its
    /// point on rail 1.
    /// </summary>
    public void CreateSurfaces()
    {
      if (m_surfaces != null)
        return;

      int rulings = Rulings == null ? 0 : Rulings.Count();
      if (Rail0 == null || Rail1 == null || 1 > rulings)
        return;

      List<double> ruling0 = new List<double>();
      List<double> ruling1 = new List<double>();

      List<Rhino.Geometry.Curve> connectingLines = new List<Rhino.Geometry.Curve>();

      Point2d[] rulingsClone = Rulings.ToArray();

      for (int i = 0; i < rulings; i++)
      {
        Rhino.Geometry.Point3d p1 = Rail0.PointAt(rulingsClone[i].X);
        Rhino.Geometry.Point3d p2 = Rail1.PointAt(rulingsClone[i].Y);
        double range = p1.DistanceTo(p2);
        // Only the first and last rulings get this check: ends closer than 1e-7 (but above 1e-15)
        // collapse to their midpoint, so the ruling degenerates to a single point.
        if (i == 0 || rulings - 1 == i)
        {
          // Get rid of garbage splits at ends that can make non-developable surfaces
          if (range < 0.0000001 && range > 0.000000000000001) // Shouldn't matter?
            p1 = p2 = (p1 + p2) / 2;
        }

        connectingLines.Add(new Rhino.Geometry.LineCurve(p1, p2));
        ruling0.Add(rulingsClone[i].X);
        ruling1.Add(rulingsClone[i].Y);
      }

      // The sweep is closed only when both rails are closed, with a tolerance of 0.01.
      Rhino.Geometry.Brep[] breps = Rhino.Geometry.Brep.CreateFromSweep(Rail0, Rail1, connectingLines, Rail0.IsClosed && Rail1.IsClosed, 1.0e-2);

      int surfaceCount = 0;
      // Two passes size the array to the valid Breps and then fill it; for example, 3 results with
      // one invalid give an array of 2.
      foreach (Rhino.Geometry.Brep brep in breps)
      {
        if (brep.IsValid)
          surfaceCount++;
      }

      m_surfaces = new Rhino.Geometry.Brep[surfaceCount];

      surfaceCount = 0;
      foreach (Rhino.Geometry.Brep brep in breps)
      {
        if (brep.IsValid)
          m_surfaces[surfaceCount++] = brep;
      }
    }
    public void ResetSurfaces()
    {
      m_surfaces = null;
      m_meshes = null;
    }
  }
}
