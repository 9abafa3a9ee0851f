// Stand-in for the host's point getter: a typed "x,y,z" (or "x,y") is a point, "@dx,dy,dz" is
// relative to the base point; nothing is drawn.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetPoint : GetBaseClass
  {
    Point3d m_base = Point3d.Unset;
    /// <summary>The cursor shown while the point is picked.</summary>
    public UI.CursorStyle Cursor { get; private set; }
    public void SetCursor(UI.CursorStyle cursor) { Cursor = cursor; }
    /// <summary>
    /// Snap points are kept, but a typed point is never moved onto one, unlike RhinoCommon, where
    /// picks snap to them.
    /// </summary>
    readonly List<Point3d> m_snaps = new List<Point3d>();
    Plane? m_constraint_plane;
    Line? m_constraint_line;
    Curve m_constraint_curve;

    public GetPoint() { }
    public Point3d BasePoint => m_base;
    public void SetBasePoint(Point3d basePoint, bool showDistanceInStatusBar) { m_base = basePoint; }
    public void AddSnapPoint(Point3d point) { m_snaps.Add(point); }
    public void AddSnapPoints(Point3d[] points) { m_snaps.AddRange(points); }
    public void ClearSnapPoints() { m_snaps.Clear(); }
    /// <summary>Construction points are points the pick can snap to, kept with the snap points.</summary>
    public void AddConstructionPoint(Point3d point) { m_snaps.Add(point); m_construction.Add(point); }
    public void ClearConstructionPoints() { foreach (var p in m_construction) m_snaps.Remove(p); m_construction.Clear(); }
    readonly List<Point3d> m_construction = new List<Point3d>();
    /// <summary>
    /// These have empty bodies here, so no line is drawn and object snap, ortho and elevator are
    /// never applied, unlike RhinoCommon's interactive pick.
    /// </summary>
    public void DrawLineFromPoint(Point3d startPoint, bool showDistanceInStatusBar) { }
    public void EnableDrawLineFromPoint(bool enable) { }
    public void PermitObjectSnap(bool permit) { }
    public void PermitConstraintOptions(bool permit) { }
    public void PermitOrthoSnap(bool permit) { }
    public void PermitElevatorMode(int permitMode) { }
    public void EnableSnapToCurves(bool enable) { }
    public void EnableObjectSnapCursors(bool enable) { }
    public void EnableCurveSnapArrow(bool drawDirectionArrowAtSnapPoint, bool reverseArrow) { }
    public bool FullFrameRedrawDuringGet { get; set; }
    public System.Drawing.Color DynamicDrawColor { get; set; } = System.Drawing.Color.Black;
    /// <summary>
    /// This returns true without checking the line, and the plane overload ignores allowElevator.
    /// </summary>
    public bool Constrain(Line line) { m_constraint_line = line; return true; }
    public bool Constrain(Plane plane, bool allowElevator) { m_constraint_plane = plane; return true; }
    /// <summary>Holds picks to the active construction plane (through the base point when asked and set).</summary>
    public bool ConstrainToConstructionPlane(bool throughBasePoint)
    {
      var plane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane();
      if (throughBasePoint && m_base.IsValid) plane.Origin = m_base;
      return Constrain(plane, false);
    }
    /// <summary>Holds picks to the target plane: the active construction plane.</summary>
    public bool ConstrainToTargetPlane() { return ConstrainToConstructionPlane(false); }
    /// <summary>
    /// allowPickingPointOffObject is ignored, so a typed point is always moved onto the curve,
    /// surface or mesh.
    /// </summary>
    public bool Constrain(Curve curve, bool allowPickingPointOffObject) { m_constraint_curve = curve; return true; }
    /// <summary>Holds picks to the surface (to its closest point).</summary>
    public bool Constrain(Surface surface, bool allowPickingPointOffObject) { m_constraint_surface = surface; return surface != null; }
    Surface m_constraint_surface;
    /// <summary>Holds picks to the mesh (to its closest point).</summary>
    public bool Constrain(Mesh mesh, bool allowPickingPointOffObject) { m_constraint_mesh = mesh; return mesh != null; }
    Mesh m_constraint_mesh;
    /// <summary>The surface the pick is held to, with the pick's parameters on it; null when there is none.</summary>
    public Surface PointOnSurface(out double u, out double v)
    {
      u = v = RhinoMath.UnsetValue;
      if (m_constraint_surface == null || !m_point.IsValid) return null;
      m_constraint_surface.ClosestPoint(m_point, out u, out v);
      return m_constraint_surface;
    }
    public Point3d[] GetConstructionPoints() { return m_construction.ToArray(); }
    public bool Constrain(Point3d from, Point3d to) { return Constrain(new Line(from, to)); }
    public void ClearConstraints() { m_constraint_curve = null; m_constraint_line = null; m_constraint_plane = null; m_constraint_surface = null; m_constraint_mesh = null; }
    public bool InterruptMouseMove() { return false; }

    public event EventHandler<GetPointDrawEventArgs> DynamicDraw;
    public event EventHandler<GetPointMouseEventArgs> MouseMove;
    public event EventHandler<GetPointMouseEventArgs> MouseDown;
    public event EventHandler<GetPointDrawEventArgs> PostDrawObjects;
    protected virtual void OnDynamicDraw(GetPointDrawEventArgs e) { DynamicDraw?.Invoke(this, e); }
    protected virtual void OnMouseMove(GetPointMouseEventArgs e) { MouseMove?.Invoke(this, e); }
    protected virtual void OnMouseDown(GetPointMouseEventArgs e) { MouseDown?.Invoke(this, e); }
    /// <summary>
    /// The body is empty here, so PostDrawObjects is never raised, unlike RhinoCommon, whose
    /// default raises it.
    /// </summary>
    protected virtual void OnPostDrawObjects(Display.DrawEventArgs e) { }

    public Point3d Point() { return m_point; }
    public Display.RhinoView View() { return RhinoDoc.ActiveDoc.Views.ActiveView; }
    /// <summary>
    /// This always gives null in this stub, while RhinoCommon gives the object the picked point
    /// lies on.
    /// </summary>
    public ObjRefPointOn PointOnObject() { return null; }
    public Curve PointOnCurve(out double t) { t = RhinoMath.UnsetValue; if (m_constraint_curve == null) return null; m_constraint_curve.ClosestPoint(m_point, out t); return m_constraint_curve; }

    Point3d Constrained(Point3d p)
    {
      if (m_constraint_curve != null && m_constraint_curve.ClosestPoint(p, out double t)) return m_constraint_curve.PointAt(t);
      if (m_constraint_surface != null && m_constraint_surface.ClosestPoint(p, out double su, out double sv)) return m_constraint_surface.PointAt(su, sv);
      if (m_constraint_mesh != null) { var mp = m_constraint_mesh.ClosestMeshPoint(p, 0); if (mp != null) return mp.Point; }
      if (m_constraint_line.HasValue) return m_constraint_line.Value.ClosestPoint(p, false);
      if (m_constraint_plane.HasValue) return m_constraint_plane.Value.ClosestPoint(p);
      return p;
    }

    internal GetResult ParsePoint(string item)
    {
      if (item.StartsWith("@") && m_base.IsValid && Point3d.TryParse(item.Substring(1), out Point3d rel))
      {
        m_point = Constrained(m_base + new Vector3d(rel));
        return GetResult.Point;
      }
      if (Point3d.TryParse(item, out Point3d p))
      {
        m_point = Constrained(p);
        return GetResult.Point;
      }
      return GetResult.NoResult;
    }

    public GetResult Get() { return Get(false); }
    public GetResult Get(bool onMouseUp) { RhinoGet.s_in_get_point++; try { return Read(ParsePoint); } finally { RhinoGet.s_in_get_point--; } }
    /// <summary>
    /// get2DPoint is ignored, so the point is parsed as in the one-argument Get.
    /// </summary>
    public GetResult Get(bool onMouseUp, bool get2DPoint) { return Get(onMouseUp); }
  }
}
