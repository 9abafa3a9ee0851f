// Stand-in for the host's reference to a document object (or a piece of it).
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class ObjRef : IDisposable
  {
    readonly RhinoObject m_object;
    readonly Guid m_id;
    readonly RhinoDoc m_doc;

    public ObjRef(RhinoObject rhinoObject) { m_object = rhinoObject; m_id = rhinoObject?.Id ?? Guid.Empty; m_doc = rhinoObject?.Document; }
    public ObjRef(Guid id) : this(RhinoDoc.ActiveDoc, id) { }
    /// <summary>A copy of another reference.</summary>
    public ObjRef(ObjRef other) { m_doc = other.m_doc; m_id = other.m_id; m_object = other.m_object; m_component = other.m_component; m_piece = other.m_piece; }
    public ObjRef(RhinoDoc doc, Guid id) { m_doc = doc; m_id = id; m_object = doc?.Objects.FindId(id); }
    /// <summary>A reference to a component (an edge, a face...) of the object.</summary>
    public ObjRef(RhinoDoc doc, Guid id, ComponentIndex componentIndex) : this(doc, id)
    {
      m_component = componentIndex;
      m_piece = PieceOf(m_object?.Geometry, componentIndex);
    }
    /// <summary>The edge or face of a brep object at the component index; null for other components.</summary>
    static GeometryBase PieceOf(GeometryBase geometry, ComponentIndex componentIndex)
    {
      if (!(geometry is Brep brep) || componentIndex.Index < 0) return null;
      if (componentIndex.ComponentIndexType == ComponentIndexType.BrepEdge && componentIndex.Index < brep.Edges.Count) return brep.Edges[componentIndex.Index];
      if (componentIndex.ComponentIndexType == ComponentIndexType.BrepFace && componentIndex.Index < brep.Faces.Count) return brep.Faces[componentIndex.Index];
      return null;
    }
    internal ObjRef(RhinoObject rhinoObject, Point3d selectionPoint) : this(rhinoObject) { m_point = selectionPoint; }
    internal ObjRef(RhinoObject rhinoObject, ComponentIndex index, GeometryBase piece) : this(rhinoObject) { m_component = index; m_piece = piece; }

    readonly Point3d m_point = Point3d.Unset;
    readonly ComponentIndex m_component = ComponentIndex.Unset;
    readonly GeometryBase m_piece;

    public Guid ObjectId => m_id;
    public RhinoDoc Document => m_doc;
    public uint RuntimeSerialNumber => Object()?.RuntimeSerialNumber ?? 0;
    /// <summary>The object referenced: once it is replaced, the document's object that took its place.</summary>
    public RhinoObject Object() { return m_object != null && m_object.IsDeleted ? m_doc?.Objects.FindId(m_id) ?? m_object : m_object; }
    public ComponentIndex GeometryComponentIndex => m_component;
    public ObjectType GeometryType => Geometry()?.ObjectType ?? ObjectType.None;
    public Point3d SelectionPoint() { return m_point; }

    /// <summary>The piece referenced (taken from the object that replaced the one picked), or the object's geometry: a copy
    /// of the document's, so the caller changes the document only by replacing or adding.</summary>
    public GeometryBase Geometry()
    {
      var copy = Object()?.Geometry?.Duplicate();
      if (m_piece == null) return copy;
      return PieceOf(copy, m_component) ?? m_piece;
    }
    public Curve Curve() { return Geometry() as Curve; }
    public BrepEdge Edge() { return Geometry() as BrepEdge; }
    /// <summary>The face referenced; for a brep of one face, that face.</summary>
    public BrepFace Face() { var g = Geometry(); return g as BrepFace ?? (g is Brep b && b.Faces.Count == 1 ? b.Faces[0] : null); }
    public Point Point() { return Geometry() as Point; }
    public PointCloud PointCloud() { return Geometry() as PointCloud; }
    public TextDot TextDot() { return Geometry() as TextDot; }
    public Mesh Mesh() { return Geometry() as Mesh; }
    public Geometry.TextEntity TextEntity() { return Geometry() as Geometry.TextEntity; }
    public Geometry.SubD SubD() { return Geometry() as Geometry.SubD; }
    /// <summary>The SubD face referenced; null when the reference is not to a SubD face.</summary>
    public Geometry.SubDFace SubDFace() { return m_component.ComponentIndexType == ComponentIndexType.SubdFace && m_object?.Geometry?.Duplicate() is Geometry.SubD subd ? subd.Faces.Find((uint)m_component.Index + 1) : null; }
    public Geometry.Hatch Hatch() { return Geometry() as Geometry.Hatch; }
    public Geometry.Light Light() { return Geometry() as Geometry.Light; }
    public Geometry.ClippingPlaneSurface ClippingPlaneSurface() { return Geometry() as Geometry.ClippingPlaneSurface; }
    public Geometry.Surface Surface() { return Geometry() as Geometry.Surface ?? Face(); }
    public Geometry.Extrusion Extrusion() { return Geometry() as Geometry.Extrusion; }
    public Brep Brep() { var g = Object()?.Geometry is Brep b ? b.DuplicateBrep() : Geometry(); return g as Brep ?? (g as Geometry.Surface)?.ToBrep(); }
    /// <summary>The surface picked (a brep's first face for a brep) and the parameters closest to the pick point (the middle of its domain when the pick has no point).</summary>
    public Geometry.Surface SurfaceParameter(out double u, out double v)
    {
      var surface = (Geometry() as Geometry.Surface) ?? (Brep()?.Faces.Count > 0 ? Brep().Faces[0].UnderlyingSurface() : null);
      u = v = RhinoMath.UnsetValue;
      if (surface == null) return null;
      if (!(m_point.IsValid && surface.ClosestPoint(m_point, out u, out v))) { u = surface.Domain(0).Mid; v = surface.Domain(1).Mid; }
      return surface;
    }

    /// <summary>The view the object was picked in: the active view (picks are typed).</summary>
    public Display.RhinoView SelectionView() { return m_doc?.Views.ActiveView; }
    /// <summary>The serial number of the layout detail the object was picked through; 0 when picked in a model view.</summary>
    public uint SelectionViewDetailSerialNumber() { return 0; }
    /// <summary>The curve picked and the parameter closest to the pick point (its start when the pick has no point).</summary>
    public Curve CurveParameter(out double parameter)
    {
      parameter = 0;
      var curve = Curve();
      if (curve == null) return null;
      if (m_point.IsValid && curve.ClosestPoint(m_point, out double t)) parameter = t;
      else parameter = curve.Domain.Min;
      return curve;
    }
    /// <summary>The block definition part the object was picked in; null, as the command line picks top-level objects.</summary>
    public InstanceObject InstanceDefinitionPart() { return null; }
    public void Dispose() { }
    public override string ToString() { return m_id.ToString(); }
  }
}
