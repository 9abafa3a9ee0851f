// Stand-in for one result object of a history replay: the new geometry replaces the object's.
using System;

namespace Rhino.DocObjects
{
  public class ReplayHistoryResult
  {
    readonly RhinoDoc m_doc;
    internal ReplayHistoryResult(RhinoDoc doc, RhinoObject existing) { m_doc = doc; ExistingObject = existing; }
    public RhinoObject ExistingObject { get; }
    public bool UpdateToBrep(Geometry.Brep brep, ObjectAttributes attributes)
    {
      // This stub ignores the attributes, and for an appended result with no object it returns
      // false instead of adding the brep as UpdateTo does; RhinoCommon applies the attributes when
      // they are given.
      if (brep == null || ExistingObject == null) return false;
      return m_doc.Objects.Replace(ExistingObject.Id, brep);
    }
    /// <summary>Puts the geometry in place of the object's, with the attributes when given.</summary>
    bool UpdateTo(Geometry.GeometryBase geometry, ObjectAttributes attributes)
    {
      if (geometry == null) return false;
      // an appended result has no object yet: the update adds it
      if (ExistingObject == null) return m_doc != null && m_doc.Objects.Add(geometry, attributes) != Guid.Empty;
      if (!m_doc.Objects.Replace(ExistingObject.Id, geometry)) return false;
      if (attributes != null) m_doc.Objects.ModifyAttributes(ExistingObject.Id, attributes, true);
      return true;
    }
    public bool UpdateToPoint(Geometry.Point3d point, ObjectAttributes attributes) { return UpdateTo(new Geometry.Point(point), attributes); }
    public bool UpdateToPointCloud(Geometry.PointCloud cloud, ObjectAttributes attributes) { return UpdateTo(cloud, attributes); }
    public bool UpdateToExtrusion(Geometry.Extrusion extrusion, ObjectAttributes attributes) { return UpdateTo(extrusion, attributes); }
    public bool UpdateToSurface(Geometry.Surface surface, ObjectAttributes attributes) { return UpdateTo(surface, attributes); }
    public bool UpdateToMesh(Geometry.Mesh mesh, ObjectAttributes attributes) { return UpdateTo(mesh, attributes); }
    public bool UpdateToSubD(Geometry.SubD subD, ObjectAttributes attributes) { return UpdateTo(subD, attributes); }
    public bool UpdateToCurve(Geometry.Curve curve, ObjectAttributes attributes) { return UpdateTo(curve, attributes); }
    public bool UpdateToHatch(Geometry.Hatch hatch, ObjectAttributes attributes) { return UpdateTo(hatch, attributes); }
    public bool UpdateToText(Geometry.TextEntity text, ObjectAttributes attributes) { return UpdateTo(text, attributes); }
    public bool UpdateToTextDot(Geometry.TextDot dot, ObjectAttributes attributes) { return UpdateTo(dot, attributes); }
    public bool UpdateToLeader(Geometry.Leader leader, ObjectAttributes attributes) { return UpdateTo(leader, attributes); }
    public bool UpdateToLinearDimension(Geometry.LinearDimension dimension, ObjectAttributes attributes) { return UpdateTo(dimension, attributes); }
    public bool UpdateToRadialDimension(Geometry.RadialDimension dimension, ObjectAttributes attributes) { return UpdateTo(dimension, attributes); }
    public bool UpdateToAngularDimension(Geometry.AngularDimension dimension, ObjectAttributes attributes) { return UpdateTo(dimension, attributes); }
    public bool UpdateToInstanceReferenceGeometry(Geometry.InstanceReferenceGeometry reference, ObjectAttributes attributes) { return UpdateTo(reference, attributes); }
  }
}
