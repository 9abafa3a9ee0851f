// Stand-in for the host's object table: the document's objects, kept in memory in the order added.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects.Tables
{
  public class ObjectTable : IList<RhinoObject>
  {
    readonly RhinoDoc m_doc;
    readonly List<RhinoObject> m_objects = new List<RhinoObject>();
    internal ObjectTable(RhinoDoc doc) { m_doc = doc; }

    public RhinoDoc Document => m_doc;
    /// <summary>Objects not deleted.</summary>
    public int Count => m_objects.Count(o => !o.IsDeleted);
    /// <summary>The boxes are computed on each read, so no cached box is dropped.</summary>
    public void InvalidateBoundingBox() { }
    public BoundingBox BoundingBox
    {
      get
      {
        var bb = BoundingBox.Empty;
        foreach (var o in this) if (o.Visible) bb.Union(o.GetBoundingBox());
        return bb;
      }
    }

    /// <summary>The bounding box of the visible objects on visible layers.</summary>
    public BoundingBox BoundingBoxVisible
    {
      get
      {
        var bb = BoundingBox.Empty;
        foreach (var o in this)
          if (o.Visible && (o.m_attributes.LayerIndex < 0 || o.m_attributes.LayerIndex >= m_doc.Layers.Count || m_doc.Layers[o.m_attributes.LayerIndex].IsVisible)) bb.Union(o.GetBoundingBox());
        return bb;
      }
    }

    // ---- adding
    public Guid Add(GeometryBase geometry) { return Add(geometry, null); }
    /// <summary>The document's object holds a duplicate of the geometry, not the caller's object.</summary>
    public Guid Add(GeometryBase geometry, ObjectAttributes attributes)
    {
      if (geometry == null || !geometry.IsValid) return Guid.Empty;
      var obj = RhinoObject.Create(geometry.Duplicate());
      return AddRhinoObject(obj, attributes);
    }
    /// <summary>Adds the geometry with the history record (reference: a reference object, kept as any other).</summary>
    public Guid Add(GeometryBase geometry, ObjectAttributes attributes, HistoryRecord history, bool reference)
    {
      var id = Add(geometry, attributes);
      if (history != null && FindId(id) is RhinoObject obj) obj.SetHistory(history);
      return id;
    }
    /// <summary>Adds a plug-in defined object (one with geometry) to the document.</summary>
    public void AddRhinoObject(Custom.CustomCurveObject curveObject) { if (curveObject?.Geometry != null) AddRhinoObject(curveObject, null); }
    public void AddRhinoObject(Custom.CustomPointObject pointObject) { if (pointObject?.Geometry != null) AddRhinoObject(pointObject, null); }
    internal Guid AddRhinoObject(RhinoObject obj, ObjectAttributes attributes)
    {
      var attrs = attributes?.Duplicate() ?? new ObjectAttributes { LayerIndex = m_doc.Layers.CurrentLayerIndex };
      if (m_doc.Layers.FindIndex(attrs.LayerIndex) == null) attrs.LayerIndex = m_doc.Layers.CurrentLayerIndex;
      var id = attrs.ObjectId == Guid.Empty || FindId(attrs.ObjectId) != null ? Guid.NewGuid() : attrs.ObjectId;
      attrs.ObjectId = id;
      obj.Id = id;
      obj.m_attributes = attrs;
      obj.Document = m_doc;
      obj.m_geometry.IsDocumentControlled = true;
      m_objects.Add(obj);
      m_doc.Modified = true;
      m_doc.RaiseAdd(obj);
      return id;
    }
    public Guid AddPoint(Point3d point) { return Add(new Point(point), null); }
    public Guid AddPoint(Point3d point, ObjectAttributes attributes) { return Add(new Point(point), attributes); }
    public Guid AddPoint(Point3d point, ObjectAttributes attributes, HistoryRecord history, bool reference) { return Add(new Point(point), attributes, history, reference); }
    public Guid AddPoint(double x, double y, double z) { return AddPoint(new Point3d(x, y, z)); }
    public IEnumerable<Guid> AddPoints(IEnumerable<Point3d> points) { return AddPoints(points, null); }
    public IEnumerable<Guid> AddPoints(IEnumerable<Point3d> points, ObjectAttributes attributes)
    {
      return points.Select(p => AddPoint(p, attributes)).ToList();
    }
    public Guid AddPointCloud(PointCloud cloud) { return Add(cloud, null); }
    public Guid AddPointCloud(PointCloud cloud, ObjectAttributes attributes) { return Add(cloud, attributes); }
    public Guid AddPointCloud(IEnumerable<Point3d> points) { return Add(new PointCloud(points), null); }
    public Guid AddPointCloud(IEnumerable<Point3d> points, ObjectAttributes attributes) { return Add(new PointCloud(points), attributes); }
    /// <summary>A point cloud of xCount by yCount by zCount points spread evenly through the box with the 8 corners.</summary>
    public Guid AddOrderedPointCloud(int xCount, int yCount, int zCount, Point3d[] boxCorners)
    {
      if (boxCorners == null || boxCorners.Length != 8 || xCount < 1 || yCount < 1 || zCount < 1) return Guid.Empty;
      var c = boxCorners;
      var cloud = new PointCloud();
      for (int k = 0; k < zCount; k++)
        for (int j = 0; j < yCount; j++)
          for (int i = 0; i < xCount; i++)
          {
            double u = xCount == 1 ? 0 : (double)i / (xCount - 1), v = yCount == 1 ? 0 : (double)j / (yCount - 1), w = zCount == 1 ? 0 : (double)k / (zCount - 1);
            var bottom = Point3d.Interpolate(Point3d.Interpolate(c[0], c[1], u), Point3d.Interpolate(c[3], c[2], u), v);
            var top = Point3d.Interpolate(Point3d.Interpolate(c[4], c[5], u), Point3d.Interpolate(c[7], c[6], u), v);
            cloud.Add(Point3d.Interpolate(bottom, top, w));
          }
      return Add(cloud, null);
    }
    public Guid AddCurve(Curve curve) { return Add(curve, null); }
    public Guid AddCurve(Curve curve, ObjectAttributes attributes) { return Add(curve, attributes); }
    public Guid AddCurve(Curve curve, ObjectAttributes attributes, HistoryRecord history, bool reference) { return Add(curve, attributes, history, reference); }
    public Guid AddLine(Line line) { return Add(new LineCurve(line), null); }
    public Guid AddLine(Line line, ObjectAttributes attributes) { return Add(new LineCurve(line), attributes); }
    public Guid AddLine(Point3d from, Point3d to) { return AddLine(new Line(from, to)); }
    public Guid AddLine(Point3d from, Point3d to, ObjectAttributes attributes) { return AddLine(new Line(from, to), attributes); }
    public Guid AddPolyline(IEnumerable<Point3d> points) { return AddPolyline(points, null); }
    public Guid AddPolyline(IEnumerable<Point3d> points, ObjectAttributes attributes) { return Add(new PolylineCurve(points), attributes); }
    public Guid AddCircle(Circle circle) { return Add(new ArcCurve(circle), null); }
    public Guid AddCircle(Circle circle, ObjectAttributes attributes) { return Add(new ArcCurve(circle), attributes); }
    public Guid AddArc(Arc arc) { return Add(new ArcCurve(arc), null); }
    public Guid AddArc(Arc arc, ObjectAttributes attributes) { return Add(new ArcCurve(arc), attributes); }
    public Guid AddInstanceObject(int instanceDefinitionIndex, Transform instanceXform) { return AddInstanceObject(instanceDefinitionIndex, instanceXform, null); }
    /// <summary>Adds the block instance with the history record (reference: a reference object, which the stand-in document keeps as any other).</summary>
    public Guid AddInstanceObject(int instanceDefinitionIndex, Transform instanceXform, ObjectAttributes attributes, HistoryRecord history, bool reference)
    {
      var id = AddInstanceObject(instanceDefinitionIndex, instanceXform, attributes);
      if (history != null && FindId(id) is RhinoObject obj) obj.SetHistory(history);
      return id;
    }
    public Guid AddInstanceObject(int instanceDefinitionIndex, Transform instanceXform, ObjectAttributes attributes)
    {
      var idef = m_doc.InstanceDefinitions.FindIndex(instanceDefinitionIndex);
      if (idef == null || idef.IsDeleted) return Guid.Empty;
      return Add(new InstanceReferenceGeometry(idef.Id, instanceXform), attributes);
    }
    public Guid AddText(TextEntity text) { return Add(text, null); }
    /// <summary>Adds a text entity as a geometric tolerance (feature control frame) object.</summary>
    public Guid AddGeometricTolerance(TextEntity text)
    {
      var id = Add(text, null);
      if (FindId(id) is TextObject obj) obj.IsGeometricTolerance = true;
      return id;
    }
    public Guid AddText(TextEntity text, ObjectAttributes attributes) { return Add(text, attributes); }
    /// <summary>A text entity with the text, plane and height of the display text.</summary>
    public Guid AddText(Display.Text3d text3d, ObjectAttributes attributes)
    {
      if (text3d == null) return Guid.Empty;
      var style = m_doc.DimStyles.Current;
      var text = TextEntity.Create(text3d.Text, text3d.TextPlane, style, false, 0, 0);
      text.TextHeight = text3d.Height;
      return Add(text, attributes);
    }
    public Guid AddText(Display.Text3d text3d) { return AddText(text3d, null); }
    public Guid AddHatch(Hatch hatch) { return Add(hatch, null); }
    public Guid AddHatch(Hatch hatch, ObjectAttributes attributes) { return Add(hatch, attributes); }
    public Guid AddHatch(Hatch hatch, ObjectAttributes attributes, HistoryRecord history, bool reference) { return Add(hatch, attributes, history, reference); }
    public Guid AddExtrusion(Extrusion extrusion) { return Add(extrusion, null); }
    public Guid AddExtrusion(Extrusion extrusion, ObjectAttributes attributes) { return Add(extrusion, attributes); }
    public Guid AddCentermark(Centermark centermark, ObjectAttributes attributes) { return Add(centermark, attributes); }
    public Guid AddLeader(Leader leader, ObjectAttributes attributes) { return Add(leader, attributes); }
    /// <summary>Adds the leader with the history record (reference: a reference object, which the stand-in document keeps as any other).</summary>
    public Guid AddLeader(Leader leader, ObjectAttributes attributes, HistoryRecord history, bool reference)
    {
      var id = Add(leader, attributes);
      if (history != null && FindId(id) is RhinoObject obj) obj.SetHistory(history);
      return id;
    }
    public Guid AddLinearDimension(LinearDimension dimension) { return AddLinearDimension(dimension, null); }
    public Guid AddLinearDimension(LinearDimension dimension, ObjectAttributes attributes) { return Add(dimension, attributes); }
    public Guid AddAngularDimension(AngularDimension dimension, ObjectAttributes attributes) { return Add(dimension, attributes); }
    public Guid AddRadialDimension(RadialDimension dimension, ObjectAttributes attributes) { return Add(dimension, attributes); }
    public Guid AddOrdinateDimension(OrdinateDimension dimension, ObjectAttributes attributes) { return Add(dimension, attributes); }
    public Guid AddBox(Box box) { return AddBox(box, null); }
    public Guid AddBox(Box box, ObjectAttributes attributes) { var brep = box.ToBrep(); return brep == null ? Guid.Empty : Add(brep, attributes); }
    public Guid AddSurface(Surface surface) { return Add(surface, null); }
    public Guid AddSurface(Surface surface, ObjectAttributes attributes) { return Add(surface, attributes); }
    /// <summary>A clipping plane that clips the listed viewports (none listed: the active view's viewport).</summary>
    public Guid AddClippingPlaneSurface(ClippingPlaneSurface clippingPlane, ObjectAttributes attributes, IEnumerable<Guid> clippedViewportIds, bool autoDelete)
    {
      if (clippingPlane == null) return Guid.Empty;
      var copy = (ClippingPlaneSurface)clippingPlane.Duplicate();
      if (clippedViewportIds != null) foreach (var id in clippedViewportIds) copy.AddClipViewportId(id);
      else if (m_doc.Views.ActiveView != null && copy.ViewportIds().Length == 0) copy.AddClipViewportId(m_doc.Views.ActiveView.ActiveViewportID);
      return Add(copy, attributes);
    }
    public Guid AddClippingPlane(Plane plane, double uMagnitude, double vMagnitude, IEnumerable<Guid> clippedViewportIds, ObjectAttributes attributes)
    {
      return AddClippingPlaneSurface(new ClippingPlaneSurface(plane, new Interval(-uMagnitude, uMagnitude), new Interval(-vMagnitude, vMagnitude)), attributes, clippedViewportIds, false);
    }
    public Guid AddBrep(Brep brep) { return Add(brep, null); }
    public Guid AddBrep(Brep brep, ObjectAttributes attributes) { return Add(brep, attributes); }
    public Guid AddMesh(Mesh mesh) { return Add(mesh, null); }
    public Guid AddMesh(Mesh mesh, ObjectAttributes attributes) { return Add(mesh, attributes); }
    public Guid AddSubD(SubD subD) { return Add(subD, null); }
    public Guid AddSubD(SubD subD, ObjectAttributes attributes) { return Add(subD, attributes); }
    public Guid AddTextDot(TextDot dot) { return Add(dot, null); }
    public Guid AddTextDot(TextDot dot, ObjectAttributes attributes) { return Add(dot, attributes); }
    public Guid AddTextDot(string text, Point3d location) { return Add(new TextDot(text, location), null); }
    public Guid AddTextDot(string text, Point3d location, ObjectAttributes attributes) { return Add(new TextDot(text, location), attributes); }
    /// <summary>A leader through the plane points (plane coordinates).</summary>
    public Guid AddLeader(string text, Plane plane, IEnumerable<Point2d> points, ObjectAttributes attributes)
    {
      var leader = Leader.Create(text, plane, null, points.Select(p => plane.PointAt(p.X, p.Y)).ToArray());
      return leader == null ? Guid.Empty : Add(leader, attributes);
    }

    // ---- finding
    public RhinoObject FindId(Guid id) { return m_objects.FirstOrDefault(o => o.Id == id && !o.IsDeleted); }
    public RhinoObject Find(Guid id) { return FindId(id); }
    public RhinoObject Find(uint runtimeSerialNumber) { return m_objects.FirstOrDefault(o => o.RuntimeSerialNumber == runtimeSerialNumber && !o.IsDeleted); }
    public GeometryBase FindGeometry(Guid id) { return FindId(id)?.Geometry; }
    public IEnumerable<RhinoObject> GetObjectList(ObjectType typeFilter)
    {
      return GetObjectList(new ObjectEnumeratorSettings { ObjectTypeFilter = typeFilter });
    }
    public int ObjectCount(ObjectEnumeratorSettings filter) { return GetObjectList(filter).Count(); }
    public IEnumerable<RhinoObject> GetObjectList(ObjectEnumeratorSettings settings)
    {
      return m_objects.Where(settings.Accepts).ToList();
    }
    public IEnumerable<RhinoObject> GetObjectList(Type typeFilter)
    {
      return GetObjectList(new ObjectEnumeratorSettings { ClassTypeFilter = typeFilter });
    }
    public IEnumerable<Guid> GetObjectIdList(ObjectEnumeratorSettings settings) { return GetObjectList(settings).Select(o => o.Id).ToList(); }
    public IEnumerable<Guid> GetObjectIdList(ObjectType typeFilter) { return GetObjectList(typeFilter).Select(o => o.Id).ToList(); }
    /// <summary>The objects in the group of the index.</summary>
    public RhinoObject[] FindByGroup(int groupIndex) { return m_doc.Groups.GroupMembers(groupIndex); }
    public RhinoObject[] FindByFilter(ObjectEnumeratorSettings filter) { return GetObjectList(filter).ToArray(); }
    public RhinoObject[] FindByObjectType(ObjectType typeFilter) { return GetObjectList(typeFilter).ToArray(); }
    public RhinoObject[] FindByUserString(string key, string value, bool caseSensitive)
    {
      var cmp = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
      return this.Where(o => string.Equals(o.Attributes.GetUserString(key), value, cmp) || string.Equals(o.Geometry.GetUserString(key), value, cmp)).ToArray();
    }
    public IEnumerable<T> GetObjectsByType<T>() where T : RhinoObject { return this.OfType<T>().ToList(); }
    public IEnumerable<T> GetObjectsByType<T>(ObjectEnumeratorSettings settings) where T : RhinoObject { return GetObjectList(settings).OfType<T>().ToList(); }
    /// <summary>Objects whose geometry and/or attributes hold the key with a value matching the pattern (* and ? wildcards).</summary>
    public RhinoObject[] FindByUserString(string key, string value, bool caseSensitive, bool searchGeometry, bool searchAttributes, ObjectType filter)
    {
      var pattern = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(value ?? "").Replace("\\*", ".*").Replace("\\?", ".") + "$",
        caseSensitive ? System.Text.RegularExpressions.RegexOptions.None : System.Text.RegularExpressions.RegexOptions.IgnoreCase);
      Func<string, bool> match = v => v != null && pattern.IsMatch(v);
      return this.Where(o => (filter == ObjectType.AnyObject || (o.ObjectType & filter) != 0)
        && ((searchAttributes && match(o.Attributes.GetUserString(key))) || (searchGeometry && o.Geometry != null && match(o.Geometry.GetUserString(key))))).ToArray();
    }
    public IEnumerable<RhinoObject> GetSelectedObjects(bool includeLights, bool includeGrips)
    {
      // includeLights has no effect: lights live in the light table and never in this list, so
      // none is returned. In RhinoCommon, true adds the selected lights.
      var selected = m_objects.Where(o => !o.IsDeleted && o.IsSelected(false) != 0).ToList();
      if (includeGrips)
        selected.AddRange(m_objects.Where(o => !o.IsDeleted && o.GripsOn).SelectMany(o => o.GetGrips() ?? new GripObject[0]).Where(g => g.IsSelected(false) != 0));
      return selected;
    }
    /// <summary>Puts the moved surface grips of the object back into its geometry; the changed object, or null.</summary>
    public RhinoObject GripUpdate(RhinoObject rhinoObject, bool deleteOriginal)
    {
      var srf = rhinoObject?.SurfaceGrips();
      var grips = rhinoObject?.GetGrips();
      if (srf == null || grips == null || !grips.Any(g => g.Moved)) return null;
      foreach (var g in grips)
        if (g.GetSurfaceCVIndices(out var cv) == 1) srf.Points.SetPoint(cv[0].Item1, cv[0].Item2, g.CurrentLocation);
      // deleteOriginal is not read, so the object's geometry is always replaced in place. In
      // RhinoCommon, false keeps the original object and adds the edited one as a new object.
      if (!Replace(rhinoObject.Id, rhinoObject.Geometry is Brep ? (GeometryBase)srf.ToBrep() : srf)) return null;
      var updated = FindId(rhinoObject.Id);
      updated.ResetSurfaceGrips();
      return updated;
    }
    public bool SelectedObjectsExist(ObjectType objectType, bool checkSubObjects)
    {
      // checkSubObjects is not read, so only whole-object selection counts. RhinoCommon can also
      // report selected subobjects such as faces or edges.
      return m_objects.Any(o => !o.IsDeleted && o.IsSelected(false) != 0 && (objectType == ObjectType.AnyObject || (o.ObjectType & objectType) != 0));
    }

    // ---- selecting
    public bool Select(Guid objectId) { return Select(objectId, true); }
    public bool Select(Guid objectId, bool select)
    {
      var o = FindId(objectId);
      return o != null && (o.Select(select) != 0) == select;
    }
    /// <summary>
    /// syncHighlight is ignored here, unlike RhinoCommon, where true makes the object's highlight
    /// follow its new selection state.
    /// </summary>
    public bool Select(Guid objectId, bool select, bool syncHighlight) { return Select(objectId, select); }
    public bool Select(Guid objectId, bool select, bool syncHighlight, bool persistentSelect, bool ignoreGripsState, bool ignoreLayerLocking, bool ignoreLayerVisibility)
    {
      var o = FindId(objectId);
      return o != null && (o.Select(select, syncHighlight, persistentSelect, ignoreGripsState, ignoreLayerLocking, ignoreLayerVisibility) != 0) == select;
    }
    public bool Select(ObjRef objref) { return Select(objref.ObjectId, true); }
    public bool Select(ObjRef objref, bool select) { return Select(objref.ObjectId, select); }
    public int Select(IEnumerable<Guid> objectIds) { return Select(objectIds, true); }
    public int Select(IEnumerable<Guid> objectIds, bool select) { return objectIds.Count(id => Select(id, select)); }
    public int Select(IEnumerable<ObjRef> objRefs) { return Select(objRefs, true); }
    public int Select(IEnumerable<ObjRef> objRefs, bool select) { return objRefs.Count(r => Select(r.ObjectId, select)); }
    public int UnselectAll() { return UnselectAll(false); }
    public int UnselectAll(bool ignorePersistentSelections)
    {
      int n = 0;
      foreach (var o in m_objects)
        if (!o.IsDeleted && o.m_selected != 0 && !(ignorePersistentSelections && o.m_selected == 2)) { o.Select(false); n++; }
      if (n > 0) m_doc.RaiseDeselectAll(n);
      return n;
    }

    // ---- changing
    public bool Replace(Guid objectId, GeometryBase geometry)
    {
      var old = FindId(objectId);
      if (old == null || geometry == null) return false;
      var obj = RhinoObject.Create(geometry.IsDocumentControlled ? geometry.Duplicate() : geometry);
      obj.Id = old.Id; obj.m_attributes = old.m_attributes; obj.Document = m_doc; obj.m_selected = old.m_selected;
      obj.m_geometry.IsDocumentControlled = true;
      // a result rebuilt by its history keeps its record; one changed otherwise loses it
      if (old.m_history != null && (old.CopyHistoryOnReplace || s_replaying.Contains(old.m_history))) obj.m_history = old.m_history;
      int i = m_objects.IndexOf(old);
      old.IsDeleted = true;
      m_objects.Insert(i + 1, obj);
      m_objects.RemoveAt(i);
      m_doc.Modified = true;
      m_doc.RaiseReplace(old, obj);
      ReplayDependants(obj.Id);
      return true;
    }

    static readonly List<HistoryRecord> s_replaying = new List<HistoryRecord>();
    /// <summary>
    /// When history updates are on, the commands of the objects made from the changed object replay their
    /// records (each record once, with its results in document order), as the host's history manager does.
    /// </summary>
    void ReplayDependants(Guid inputId)
    {
      if (!ApplicationSettings.HistorySettings.UpdateEnabled) return;
      var records = m_objects.Where(o => !o.IsDeleted && o.m_history != null && !s_replaying.Contains(o.m_history) && o.HistoryParents().Contains(inputId))
        .Select(o => o.m_history).Distinct().ToList();
      foreach (var record in records)
      {
        var results = m_objects.Where(o => !o.IsDeleted && o.m_history == record).ToArray();
        s_replaying.Add(record);
        try { record.Command.Replay(new ReplayHistoryData(m_doc, record, results)); }
        finally { s_replaying.Remove(record); }
      }
    }
    public bool Replace(ObjRef objref, GeometryBase geometry) { return objref != null && Replace(objref.ObjectId, geometry); }
    /// <summary>A locked object is replaced only when ignoreModes is set.</summary>
    public bool Replace(Guid objectId, GeometryBase geometry, bool ignoreModes)
    {
      var old = FindId(objectId);
      if (!ignoreModes && old != null && old.IsLocked) return false;
      return Replace(objectId, geometry);
    }
    /// <summary>Commits an object changed in place, or puts another object's geometry in its place.</summary>
    public bool Replace(ObjRef objref, RhinoObject newObject)
    {
      if (objref == null || newObject == null) return false;
      var old = FindId(objref.ObjectId);
      if (old == null) return false;
      if (ReferenceEquals(old, newObject)) { m_doc.Modified = true; m_doc.RaiseReplace(old, old); ReplayDependants(old.Id); return true; }
      return Replace(objref.ObjectId, newObject.Geometry);
    }
    public bool Replace(ObjRef objref, Point3d point) { return Replace(objref, new Point(point)); }
    public bool Replace(Guid objectId, Point3d point) { return Replace(objectId, new Point(point)); }
    public bool Replace(ObjRef objref, Line line) { return Replace(objref, new LineCurve(line)); }
    public bool Replace(Guid objectId, Polyline polyline) { return Replace(objectId, new PolylineCurve(polyline)); }
    public bool Replace(Guid objectId, Line line) { return Replace(objectId, new LineCurve(line)); }
    public bool Replace(ObjRef objref, Polyline polyline) { return Replace(objref, new PolylineCurve(polyline)); }
    public bool Replace(ObjRef objref, Circle circle) { return Replace(objref, new ArcCurve(circle)); }
    public bool Replace(ObjRef objref, Arc arc) { return Replace(objref, new ArcCurve(arc)); }
    public bool Replace(Guid objectId, Circle circle) { return Replace(objectId, new ArcCurve(circle)); }
    public bool Replace(Guid objectId, Arc arc) { return Replace(objectId, new ArcCurve(arc)); }

    public bool ModifyAttributes(Guid objectId, ObjectAttributes newAttributes, bool quiet)
    {
      var o = FindId(objectId);
      return o != null && ModifyAttributes(o, newAttributes, quiet);
    }
    public bool ModifyAttributes(ObjRef objref, ObjectAttributes newAttributes, bool quiet) { return objref != null && ModifyAttributes(objref.ObjectId, newAttributes, quiet); }
    public bool ModifyAttributes(RhinoObject obj, ObjectAttributes newAttributes, bool quiet)
    {
      if (obj == null || newAttributes == null) return false;
      var old = obj.m_attributes;
      var attrs = newAttributes.Duplicate();
      attrs.ObjectId = obj.Id;
      obj.m_attributes = attrs;
      obj.m_edited_attributes = null;
      if (!obj.Visible || obj.IsLocked) obj.m_selected = 0;
      m_doc.Modified = true;
      m_doc.RaiseModifyAttributes(obj, old, attrs);
      return true;
    }

    public bool Delete(Guid objectId, bool quiet)
    {
      var o = FindId(objectId);
      return o != null && Delete(o, quiet);
    }
    public bool Delete(ObjRef objref, bool quiet) { return objref != null && Delete(objref.ObjectId, quiet); }
    public bool Delete(RhinoObject obj, bool quiet) { return Delete(obj, quiet, false); }
    public bool Delete(RhinoObject obj) { return Delete(obj, true, false); }
    public bool Delete(RhinoObject obj, bool quiet, bool ignoreModes)
    {
      if (obj == null || obj.IsDeleted || obj.Document != m_doc) return false;
      if (!ignoreModes && obj.IsLocked) return false;
      obj.m_selected = 0;
      obj.IsDeleted = true;
      m_doc.Modified = true;
      m_doc.RaiseDelete(obj);
      return true;
    }
    public int Delete(IEnumerable<Guid> objectIds, bool quiet) { return objectIds.ToList().Count(id => Delete(id, quiet)); }
    public bool Undelete(RhinoObject rhinoObject)
    {
      // Raises no RhinoDoc.UndeleteRhinoObject event and leaves the document's Modified flag as it
      // was, unlike RhinoCommon, which reports each undelete through that event.
      if (rhinoObject == null || !rhinoObject.IsDeleted) return false;
      rhinoObject.IsDeleted = false;
      if (!m_objects.Contains(rhinoObject)) m_objects.Add(rhinoObject);
      return true;
    }
    public bool Purge(RhinoObject rhinoObject) { return rhinoObject != null && m_objects.Remove(rhinoObject); }

    public bool Show(Guid objectId, bool ignoreLayerMode) { return SetMode(FindWithDeleted(objectId), ObjectMode.Hidden, ObjectMode.Normal); }
    public bool Show(ObjRef objref, bool ignoreLayerMode) { return objref != null && Show(objref.ObjectId, ignoreLayerMode); }
    public bool Show(RhinoObject obj, bool ignoreLayerMode) { return obj != null && Show(obj.Id, ignoreLayerMode); }
    public bool Hide(Guid objectId, bool ignoreLayerMode) { return SetMode(FindId(objectId), null, ObjectMode.Hidden); }
    /// <summary>Hides the object and tags it with the hide group's name.</summary>
    public bool Hide(Guid objectId, bool ignoreLayerMode, string hideGroupName)
    {
      var o = FindId(objectId);
      if (o == null || !Hide(objectId, ignoreLayerMode)) return false;
      o.m_hide_group = hideGroupName;
      return true;
    }
    public bool Hide(ObjRef objref, bool ignoreLayerMode) { return objref != null && Hide(objref.ObjectId, ignoreLayerMode); }
    public bool Hide(RhinoObject obj, bool ignoreLayerMode) { return obj != null && Hide(obj.Id, ignoreLayerMode); }
    public bool Lock(Guid objectId, bool ignoreLayerMode) { return SetMode(FindId(objectId), null, ObjectMode.Locked); }
    public bool Lock(ObjRef objref, bool ignoreLayerMode) { return objref != null && Lock(objref.ObjectId, ignoreLayerMode); }
    public bool Lock(RhinoObject obj, bool ignoreLayerMode) { return obj != null && Lock(obj.Id, ignoreLayerMode); }
    public bool Unlock(Guid objectId, bool ignoreLayerMode) { return SetMode(FindId(objectId), ObjectMode.Locked, ObjectMode.Normal); }
    public bool Unlock(ObjRef objref, bool ignoreLayerMode) { return objref != null && Unlock(objref.ObjectId, ignoreLayerMode); }
    public bool Unlock(RhinoObject obj, bool ignoreLayerMode) { return obj != null && Unlock(obj.Id, ignoreLayerMode); }
    RhinoObject FindWithDeleted(Guid id) { return m_objects.FirstOrDefault(o => o.Id == id && !o.IsDeleted); }
    bool SetMode(RhinoObject obj, ObjectMode? from, ObjectMode to)
    {
      if (obj == null) return false;
      if (from.HasValue && obj.m_attributes.Mode != from.Value) return false;
      if (obj.m_attributes.Mode == to) return false;
      var attrs = obj.m_attributes.Duplicate();
      attrs.Mode = to;
      return ModifyAttributes(obj, attrs, true);
    }

    public Guid Transform(Guid objectId, Transform xform, bool deleteOriginal)
    {
      var o = FindId(objectId);
      if (o == null || !xform.IsValid) return Guid.Empty;
      var g = o.Geometry.Duplicate();
      if (!g.Transform(xform)) return Guid.Empty;
      if (deleteOriginal) return Replace(objectId, g) ? objectId : Guid.Empty;
      var attrs = o.m_attributes.Duplicate(); attrs.ObjectId = Guid.Empty;
      return Add(g, attrs);
    }
    public Guid Transform(ObjRef objref, Transform xform, bool deleteOriginal) { return objref == null ? Guid.Empty : Transform(objref.ObjectId, xform, deleteOriginal); }
    public Guid Transform(RhinoObject obj, Transform xform, bool deleteOriginal) { return obj == null ? Guid.Empty : Transform(obj.Id, xform, deleteOriginal); }
    public Guid Duplicate(Guid objectId) { return Transform(objectId, Geometry.Transform.Identity, false); }

    public IEnumerator<RhinoObject> GetEnumerator() { return Live().GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

    /// <summary>The table read as a list: the objects not deleted, in the order added; it changes through the table's own calls only.</summary>
    List<RhinoObject> Live() { return m_objects.Where(o => !o.IsDeleted).ToList(); }
    RhinoObject IList<RhinoObject>.this[int index] { get { return Live()[index]; } set { throw new NotSupportedException(); } }
    int IList<RhinoObject>.IndexOf(RhinoObject item) { return Live().IndexOf(item); }
    void IList<RhinoObject>.Insert(int index, RhinoObject item) { throw new NotSupportedException(); }
    void IList<RhinoObject>.RemoveAt(int index) { throw new NotSupportedException(); }
    void ICollection<RhinoObject>.Add(RhinoObject item) { throw new NotSupportedException(); }
    void ICollection<RhinoObject>.Clear() { throw new NotSupportedException(); }
    bool ICollection<RhinoObject>.Contains(RhinoObject item) { return Live().Contains(item); }
    void ICollection<RhinoObject>.CopyTo(RhinoObject[] array, int arrayIndex) { Live().CopyTo(array, arrayIndex); }
    bool ICollection<RhinoObject>.Remove(RhinoObject item) { throw new NotSupportedException(); }
    bool ICollection<RhinoObject>.IsReadOnly => true;
  }
}
