// Stand-in for the host's object getter: typed items pick document objects by id or by name;
// with pre-selection on, the objects already selected are taken; Enter ends a multiple pick.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetObject : GetBaseClass
  {
    readonly List<ObjRef> m_picked = new List<ObjRef>();
    GetObjectGeometryFilter m_filter;
    bool m_preselect = true, m_postselect = true;
    bool m_was_preselected;

    public GetObject() { }
    public ObjectType GeometryFilter { get; set; } = ObjectType.AnyObject;
    public GeometryAttributeFilter GeometryAttributeFilter { get; set; }
    public bool SubObjectSelect { get; set; } = true;
    public bool GroupSelect { get; set; }
    public bool ReferenceObjectSelect { get; set; } = true;
    public bool LockedObjectSelect { get; set; }
    public bool DeselectAllBeforePostSelect { get; set; } = true;
    public bool OneByOnePostSelect { get; set; }
    public bool AlreadySelectedObjectSelect { get; set; }
    public bool BottomObjectPreference { get; set; }
    public bool ChooseOneQuestion { get; set; }
    public bool InactiveDetailPickEnabled { get; set; }
    public bool ProcessGeometryFilter { get; set; }
    public bool ObjectsWerePreselected => m_was_preselected;
    public int ObjectCount => m_picked.Count;
    public void EnablePreSelect(bool enable, bool ignoreUnacceptablePreselectedObjects) { m_preselect = enable; }
    public void DisablePreSelect() { m_preselect = false; }
    public void EnablePostSelect(bool enable) { m_postselect = enable; }
    public void EnableClearObjectsOnEntry(bool enable) { m_clear_on_entry = enable; }
    public void EnableUnselectObjectsOnExit(bool enable) { m_unselect_on_exit = enable; }
    public void EnableHighlight(bool enable) { }
    public void EnableSelPrevious(bool enable) { }
    public void EnableIgnoreGrips(bool enable) { }
    public void EnablePressEnterWhenDonePrompt(bool enable) { }
    public void SetCustomGeometryFilter(GetObjectGeometryFilter filter) { m_filter = filter; }
    public void ClearObjects() { m_picked.Clear(); }
    bool m_clear_on_entry = true, m_unselect_on_exit = true;
    /// <summary>Objects picked while a command runs; the host unselects them when it ends.</summary>
    internal static readonly List<RhinoObject> PostSelected = new List<RhinoObject>();

    public virtual bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
    {
      return m_filter == null || m_filter(rhObject, geometry, componentIndex);
    }

    /// <summary>The picked object at the index; null past the picked ones (nothing picked).</summary>
    public ObjRef Object(int index) { return index >= 0 && index < m_picked.Count ? m_picked[index] : null; }
    public Display.RhinoView View() { return RhinoDoc.ActiveDoc.Views.ActiveView; }
    public ObjRef[] Objects() { return m_picked.ToArray(); }

    bool Passes(RhinoObject obj)
    {
      if (obj == null || obj.IsDeleted) return false;
      if (obj.IsLocked && !LockedObjectSelect) return false;
      if (obj.IsHidden) return false;
      // A single-face brep counts as a surface, as the host picks it.
      var type = obj.ObjectType;
      if (obj.Geometry is Brep b && b.Faces.Count == 1) type |= ObjectType.Surface;
      // A brep of several faces is a polysurface.
      else if (obj.Geometry is Brep && type.HasFlag(ObjectType.Brep)) type |= ObjectType.PolysrfFilter;
      if (GeometryFilter != ObjectType.AnyObject && GeometryFilter != ObjectType.None && (type & GeometryFilter) == 0) return false;
      if (!AttributeFilterPasses(obj.Geometry)) return false;
      return CustomGeometryFilter(obj, obj.Geometry, ComponentIndex.Unset);
    }
    bool AttributeFilterPasses(GeometryBase g)
    {
      var f = GeometryAttributeFilter;
      if (f == 0) return true;
      if (g is Curve c)
      {
        // a curve object is a wire curve, never a brep's edge
        if ((f & (GeometryAttributeFilter.WireCurve | GeometryAttributeFilter.EdgeCurve)) == GeometryAttributeFilter.EdgeCurve) return false;
        if ((f & (GeometryAttributeFilter.ClosedCurve | GeometryAttributeFilter.OpenCurve)) == GeometryAttributeFilter.ClosedCurve) return c.IsClosed;
        if ((f & (GeometryAttributeFilter.ClosedCurve | GeometryAttributeFilter.OpenCurve)) == GeometryAttributeFilter.OpenCurve) return !c.IsClosed;
      }
      return true;
    }

    /// <summary>A piece of a brep typed as "object:e2" (its edge 2) or "object:f0" (its face 0), or a SubD or mesh face ("object:f1"), the object by id or name; null for other items.</summary>
    ObjRef Piece(RhinoDoc doc, string item)
    {
      int colon = item.LastIndexOf(':');
      if (colon <= 0 || colon + 2 > item.Length || !int.TryParse(item.Substring(colon + 2), out int index) || index < 0) return null;
      char kind = char.ToLowerInvariant(item[colon + 1]);
      if (kind != 'e' && kind != 'f') return null;
      var obj = Matching(doc, item.Substring(0, colon)).FirstOrDefault(o => o.Geometry is Brep || o.Geometry is SubD || o.Geometry is Mesh);
      if (obj == null || obj.IsDeleted || obj.IsHidden || (obj.IsLocked && !LockedObjectSelect)) return null;
      // A SubD face is picked as itself when no brep proxy is asked for.
      if (obj.Geometry is SubD subd)
        return kind == 'f' && !ProxyBrepFromSubD && index < subd.Faces.Count ? new ObjRef(obj, new ComponentIndex(ComponentIndexType.SubdFace, index), null) : null;
      // A mesh face ("object:f3") refers to the whole mesh with the face's component index.
      if (obj.Geometry is Mesh mesh)
        return kind == 'f' && index < mesh.Faces.Count ? new ObjRef(obj, new ComponentIndex(ComponentIndexType.MeshFace, index), null) : null;
      var brep = (Brep)obj.Geometry;
      if (kind == 'e' && index < brep.Edges.Count) return new ObjRef(obj, new ComponentIndex(ComponentIndexType.BrepEdge, index), brep.Edges[index]);
      if (kind == 'f' && index < brep.Faces.Count) return new ObjRef(obj, new ComponentIndex(ComponentIndexType.BrepFace, index), brep.Faces[index]);
      return null;
    }
    bool PiecePasses(ObjRef piece)
    {
      // An edge is a curve too where edge curves are asked for, or no attribute filter is set.
      var type = piece.Geometry() is BrepEdge ? ObjectType.EdgeFilter | (GeometryAttributeFilter == 0 || (GeometryAttributeFilter & GeometryAttributeFilter.EdgeCurve) != 0 ? ObjectType.Curve : ObjectType.None) : piece.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.MeshFace ? ObjectType.MeshFace : ObjectType.Surface;
      if (GeometryFilter != ObjectType.AnyObject && GeometryFilter != ObjectType.None && (type & GeometryFilter) == 0) return false;
      if (piece.Geometry() is BrepEdge edge && (GeometryAttributeFilter & (GeometryAttributeFilter.TrimmingBoundaryEdge | GeometryAttributeFilter.SurfaceBoundaryEdge)) != 0)
      {
        // an edge on a side of its face's surface is a surface boundary; any other is a trimming boundary
        var trims = edge.TrimIndices();
        bool onSide = trims.Length > 0 && trims.All(i => { var iso = edge.Brep.Trims[i].IsoStatus; return iso == IsoStatus.West || iso == IsoStatus.East || iso == IsoStatus.South || iso == IsoStatus.North; });
        bool trimming = trims.Length > 0 && !onSide;
        if (!((GeometryAttributeFilter.HasFlag(GeometryAttributeFilter.TrimmingBoundaryEdge) && trimming) || (GeometryAttributeFilter.HasFlag(GeometryAttributeFilter.SurfaceBoundaryEdge) && onSide))) return false;
      }
      return CustomGeometryFilter(piece.Object(), piece.Geometry(), piece.GeometryComponentIndex);
    }
    IEnumerable<RhinoObject> Matching(RhinoDoc doc, string item)
    {
      if (Guid.TryParse(item, out Guid id)) { var o = doc.Objects.FindId(id); return o == null ? Enumerable.Empty<RhinoObject>() : new[] { o }; }
      return doc.Objects.Where(o => string.Equals(o.Name, item, StringComparison.OrdinalIgnoreCase)).ToList();
    }

    /// <summary>When false, faces of SubD objects are picked as SubD faces; when true they would come as faces of a brep proxy, which this stand-in does not make (no SubD face is picked).</summary>
    public bool ProxyBrepFromSubD { get; set; } = true;

    public GetResult Get() { return GetMultiple(1, 1); }
    public GetResult GetMultiple(int minimumNumber, int maximumNumber)
    {
      RhinoGet.s_in_get_object++;
      try { return GetMultipleCore(minimumNumber, maximumNumber); }
      finally { RhinoGet.s_in_get_object--; }
    }
    GetResult GetMultipleCore(int minimumNumber, int maximumNumber)
    {
      var doc = RhinoDoc.ActiveDoc;
      if (m_clear_on_entry) m_picked.Clear();
      m_was_preselected = false;
      if (m_preselect)
      {
        // Selected grips are taken when the filter asks for grips.
        bool grips = GeometryFilter != ObjectType.AnyObject && (GeometryFilter & ObjectType.Grip) != 0;
        var pre = doc.Objects.GetSelectedObjects(false, grips).Where(Passes).ToList();
        if (pre.Count > 0 && (maximumNumber <= 0 || pre.Count <= maximumNumber || maximumNumber == 1) && pre.Count >= Math.Max(1, minimumNumber))
        {
          foreach (var o in pre.Take(maximumNumber == 1 ? 1 : int.MaxValue)) m_picked.Add(new ObjRef(o));
          m_was_preselected = true;
          return SetObjectResult();
        }
      }
      if (!m_postselect) { ForceResult(GetResult.Cancel); return GetResult.Cancel; }
      if (DeselectAllBeforePostSelect) doc.Objects.UnselectAll();
      int need = Math.Max(1, minimumNumber);
      for (; ; )
      {
        bool enough = m_picked.Count >= need;
        var saved = m_accept_nothing;
        if (enough) m_accept_nothing = true;
        var rc = Read(item =>
        {
          var piece = SubObjectSelect ? Piece(doc, item) : null;
          if (piece != null)
          {
            if (!PiecePasses(piece) || m_picked.Any(p => p.ObjectId == piece.ObjectId && p.GeometryComponentIndex.Index == piece.GeometryComponentIndex.Index)) return GetResult.NoResult;
            m_picked.Add(piece);
            piece.Object().Select(true);
            if (m_unselect_on_exit) PostSelected.Add(piece.Object());
            return GetResult.Object;
          }
          var found = Matching(doc, item).Where(Passes).Where(o => !m_picked.Any(p => p.ObjectId == o.Id)).ToList();
          if (found.Count == 0) return GetResult.NoResult;
          foreach (var o in found)
          {
            if (maximumNumber > 0 && m_picked.Count >= maximumNumber) break;
            m_picked.Add(new ObjRef(o));
            o.Select(true);
            if (m_unselect_on_exit) PostSelected.Add(o);
          }
          return GetResult.Object;
        });
        m_accept_nothing = saved;
        if (rc == GetResult.Object)
        {
          if (maximumNumber > 0 && m_picked.Count >= maximumNumber) return GetResult.Object;
          if (maximumNumber == 1) return GetResult.Object;
          continue;
        }
        if (rc == GetResult.Nothing && enough) return SetObjectResult();
        return rc;
      }
    }
    GetResult SetObjectResult() { ForceResult(GetResult.Object); return GetResult.Object; }
  }
}
