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

    public ObjRef Object(int index) { return m_picked[index]; }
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
        if ((f & (GeometryAttributeFilter.ClosedCurve | GeometryAttributeFilter.OpenCurve)) == GeometryAttributeFilter.ClosedCurve) return c.IsClosed;
        if ((f & (GeometryAttributeFilter.ClosedCurve | GeometryAttributeFilter.OpenCurve)) == GeometryAttributeFilter.OpenCurve) return !c.IsClosed;
      }
      return true;
    }

    IEnumerable<RhinoObject> Matching(RhinoDoc doc, string item)
    {
      if (Guid.TryParse(item, out Guid id)) { var o = doc.Objects.FindId(id); return o == null ? Enumerable.Empty<RhinoObject>() : new[] { o }; }
      return doc.Objects.Where(o => string.Equals(o.Name, item, StringComparison.OrdinalIgnoreCase)).ToList();
    }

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
        var pre = doc.Objects.GetSelectedObjects(false, false).Where(Passes).ToList();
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
