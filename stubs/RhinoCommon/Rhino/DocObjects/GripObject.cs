// Stand-in for the host's grip (control point) object: a point that belongs to another object.
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class GripObject : RhinoObject
  {
    internal GripObject() { }
    /// <summary>A grip of the object with the id, at the given index of its grip list.</summary>
    internal GripObject(Guid ownerId, int index, Point3d location) { OwnerId = ownerId; Index = index; OriginalLocation = CurrentLocation = location; m_geometry = new Point(location); }
    public Guid OwnerId { get; internal set; }
    public override ObjectType ObjectType => ObjectType.Grip;
    /// <summary>The kind of grip (curve control point, mesh vertex...), as the host's grip classes name it.</summary>
    internal Guid ClassId { get; set; }
    public int Index { get; internal set; }
    public Point3d OriginalLocation { get; internal set; }
    public Point3d CurrentLocation { get; set; }
    internal bool m_moved_other;
    public bool Moved => CurrentLocation != OriginalLocation || m_moved_other;
    public void UndoMove() { CurrentLocation = OriginalLocation; m_moved_other = false; OnUndoMoveCore(); }
    internal virtual void OnUndoMoveCore() { }
    /// <summary>The custom grips this grip belongs to, or null for the host's own grips.</summary>
    internal Custom.CustomObjectGrips Owner { get; set; }
    /// <summary>The grip's own frame; the host's control point grips report none.</summary>
    public bool GetGripDirections(out Vector3d u, out Vector3d v, out Vector3d normal) { return GetGripDirectionsCore(out u, out v, out normal); }
    public bool GetSurfaceParameters(out double u, out double v) { return GetSurfaceParametersCore(out u, out v); }
    public bool GetCurveParameters(out double t) { return GetCurveParametersCore(out t); }
    /// <summary>The surface control points the grip stands for: their count, 0 when it names none or one outside the surface.</summary>
    public int GetSurfaceCVIndices(out Tuple<int, int>[] cvIndices) { return GetSurfaceCVIndicesCore(out cvIndices); }
    public int GetCurveCVIndices(ref int[] cvIndices) { return GetCurveCVIndicesCore(ref cvIndices); }
    /// <summary>The grip that many steps away in the grip list's directions, from the grips that own this one.</summary>
    public GripObject NeighborGrip(int directionR, int directionS, int directionT, bool wrap) { return Owner?.OwnerNeighborGrip(Index, directionR, directionS, directionT, wrap); }
    internal virtual bool GetGripDirectionsCore(out Vector3d u, out Vector3d v, out Vector3d normal) { u = v = normal = Vector3d.Zero; return false; }
    internal virtual bool GetSurfaceParametersCore(out double u, out double v) { u = v = 0; return false; }
    internal virtual bool GetCurveParametersCore(out double t) { t = 0; return false; }
    internal virtual int GetSurfaceCVIndicesCore(out Tuple<int, int>[] cvIndices) { cvIndices = null; return 0; }
    internal virtual int GetCurveCVIndicesCore(ref int[] cvIndices) { return 0; }
    public void Move(Transform xform) { var p = CurrentLocation; p.Transform(xform); CurrentLocation = p; }
    public void Move(Vector3d delta) { CurrentLocation = CurrentLocation + delta; }
    public void Move(Point3d newLocation) { CurrentLocation = newLocation; }
  }
}
