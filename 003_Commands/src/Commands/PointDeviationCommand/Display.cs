/*
 * Draws line segments, each with a point, and standalone points over one Rhino document's objects,
 * in up to five color groups. Callers add entries with AddHair and AddPoint, set each group's
 * color with SetColor and read the lines back with GetHairs. The draw override sorts the entries
 * into per-color arrays once and reuses them until an add or clear discards them. It draws only in
 * the page or model space the document had when the conduit was created.
 */
namespace Commands.Commands.PointDeviationCommand
{
  using System.Collections.Generic;

  using Rhino.Display;
  using Rhino;
  using Rhino.DocObjects;
  using Rhino.Geometry;

  internal class Display : DisplayConduit
  {
    /// <summary>
    /// Serial number of the only document this conduit draws in; draw calls for any other document
    /// return at once.
    /// </summary>
    private readonly uint _docSerialNumber;

    private class Hair
    {
      public HairColor ColorIndex { get; set; }
      public bool DrawLine { get; set; }
      public Point3d Point { get; set; }
      public Line Line { get; set; }
      public bool CloudPoint { get; set; }
    }

    /// <summary>
    /// Per-color caches built in PostDrawObjects and indexed 0 to 4 by color value; null means they
    /// must be rebuilt from m_hairs.
    /// </summary>
    List<Line[]> _hairs;
    List<Point3d[]> _points;
    List<Point3d[]> _otherPoints;

    public Display(uint documentSerialNumber)
    {
      _docSerialNumber = documentSerialNumber;
      UpdatePointStyle();
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(_docSerialNumber);
      if (null != doc)
        Space = doc.ActiveSpace;
    }

    public void UpdatePointStyle()
    {
      var wireframe_mode = DisplayModeDescription.FindByName("Wireframe");
      m_ps = wireframe_mode.DisplayAttributes.PointCloudStyle;
      // Sets the fallback point style and half the point-cloud radius from the Wireframe mode;
      // PostDrawObjects uses these when the pipeline has no attributes.
      m_psize = wireframe_mode.DisplayAttributes.PointCloudRadius * 0.5f;
    }

    /// <summary>
    /// One color per group, filled by SetColor and indexed by the numeric HairColor value; a slot
    /// never set keeps the default Color.
    /// </summary>
    private readonly System.Drawing.Color[] m_colors = new System.Drawing.Color[5];

    private readonly List<Hair> m_hairs = new List<Hair>();

    private ActiveSpace Space { get; set; } = ActiveSpace.ModelSpace;

    /// <summary>
    /// Returns only entries added with a line, in insertion order, with their colors as a parallel
    /// array of the same length.
    /// </summary>
    public Line[] GetHairs(out HairColor[] colors)
    {
      List<Line> lines = new List<Line>();
      List<HairColor> color_indices = new List<HairColor>();
      foreach (Hair hair in m_hairs)
      {
        if (hair.DrawLine)
        {
          lines.Add(hair.Line);
          color_indices.Add(hair.ColorIndex);
        }
      }
      colors = color_indices.ToArray();
      return lines.ToArray();
    }

    public void SetColor(HairColor which, Eto.Drawing.Color color)
    {
      if (HairColor.Unknown == which)
        return;
      m_colors[(int)which] = PointDeviationViewModel.ConvertEtoColor(color);
    }

    public void ClearHairs()
    {
      m_hairs.Clear();
      _hairs = null;
      _points = null;
      _otherPoints = null;
    }


    public void AddHair(Line l, Point3d p, HairColor which, bool cloudPoint)
    {
      var h = new Hair { Line = l, DrawLine = true, Point = p, ColorIndex = which, CloudPoint = cloudPoint };
      m_hairs.Add(h);
      _hairs = null;
      _points = null;
    }

    public void AddPoint(Point3d p, HairColor which, bool cloudPoint)
    {
      var h = new Hair { DrawLine = false, Point = p, ColorIndex = which, CloudPoint = cloudPoint };
      m_hairs.Add(h);
      _hairs = null;
      _points = null;
    }

    private Rhino.Display.PointStyle m_ps;
    private float m_psize;

    protected override void PostDrawObjects(DrawEventArgs e)
    {
      var doc = e.RhinoDoc;
      if (doc == null || doc.RuntimeSerialNumber != _docSerialNumber)
        return;

      // A page-space conduit draws only in the layout's main viewport, and a model-space one only
      // outside it.
      bool is_page = (e.Viewport.ViewportType == ViewportType.PageViewMainViewport);
      if (Space == ActiveSpace.PageSpace && !is_page)
        return; // do not draw in model space
      if ((Space != ActiveSpace.PageSpace) && is_page)
        return; // do not draw in page space

      if (null == _hairs)
      {
        _hairs = new List<Line[]>();
        _points = new List<Point3d[]>();
        _otherPoints = new List<Point3d[]>();

        // Entries whose color value is outside 0 to 4 match no pass and are never drawn; an entry
        // with a line contributes both its line and its point.
        for (int i = 0; i < 5; i++)
        {
          var l = new List<Line>();
          var p = new List<Point3d>();
          var o = new List<Point3d>();
          foreach (Hair hair in m_hairs)
          {
            if ((int)hair.ColorIndex != i)
              continue;
            if (hair.DrawLine)
              l.Add(hair.Line);
            if (hair.CloudPoint)
              p.Add(hair.Point);
            else
              o.Add(hair.Point);
          }
          _hairs.Add(l.ToArray());
          _points.Add(p.ToArray());
          _otherPoints.Add(o.ToArray());
        }
      }

      for (int i = 0; i < 5; i++)
      {
        System.Drawing.Color c = m_colors[i];
        e.Display.DrawLinesNoClip(_hairs[i], c, 1);
      }

      // Pipeline attributes replace the Wireframe fallback: a cloud radius of 4 and a point radius
      // of 3 give 2 for cloud points and 4 for the others.
      var ps = m_ps;
      float point_cloud_radius = m_psize;
      float point_radius = m_psize * 2.0f;
      var attributes = e.Display.DisplayPipelineAttributes;
      if (null != attributes)
      {
        ps = attributes.PointCloudStyle;
        point_cloud_radius = attributes.PointCloudRadius * 0.5f;
        point_radius = System.Math.Max(attributes.PointCloudRadius, attributes.PointRadius);
      }

      // Points are biased toward the camera so they show over the geometry they sit on; the
      // previous mode is restored afterwards for the rest of the pipeline.
      var previousZBIAS = e.Display.ZBiasMode;
      e.Display.ZBiasMode = ZBiasMode.TowardsCamera;

      for (int i = 0; i < 5; i++)
      {
        System.Drawing.Color c = m_colors[i];
        if (_points[i].Length > 0)
          e.Display.DrawPoints(_points[i], ps, point_cloud_radius, c);
        if (_otherPoints[i].Length > 0)
          e.Display.DrawPoints(_otherPoints[i], ps, point_radius, c);
      }

      e.Display.ZBiasMode = previousZBIAS;
    }

  }
}
