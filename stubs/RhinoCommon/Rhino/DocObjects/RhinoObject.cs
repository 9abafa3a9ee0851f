// Stand-in for the host's document object: geometry, attributes and selection state, kept in memory.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class RhinoObject : ModelComponent
  {
    static uint s_next_serial = 1;
    static readonly Dictionary<uint, RhinoObject> s_by_serial = new Dictionary<uint, RhinoObject>();

    internal GeometryBase m_geometry;
    internal ObjectAttributes m_attributes;
    /// <summary>The attributes handed out for editing; they reach the object through CommitChanges or the document's modify calls.</summary>
    internal ObjectAttributes m_edited_attributes;
    internal int m_selected; // 0 = not, 1 = selected, 2 = selected persistently

    internal RhinoObject() { RuntimeSerialNumber = s_next_serial++; s_by_serial[RuntimeSerialNumber] = this; }

    /// <summary>The document object of the geometry's kind.</summary>
    internal static RhinoObject Create(GeometryBase geometry)
    {
      RhinoObject obj;
      if (geometry is Point) obj = new PointObject();
      else if (geometry is PointCloud) obj = new PointCloudObject();
      else if (geometry is Curve) obj = new CurveObject();
      else if (geometry is Brep) obj = new BrepObject();
      else if (geometry is TextDot) obj = new TextDotObject();
      else if (geometry is TextEntity) obj = new TextObject();
      else if (geometry is Leader) obj = new LeaderObject();
      else if (geometry is LinearDimension) obj = new LinearDimensionObject();
      else if (geometry is AngularDimension) obj = new AngularDimensionObject();
      else if (geometry is RadialDimension) obj = new RadialDimensionObject();
      else if (geometry is OrdinateDimension) obj = new OrdinateDimensionObject();
      else if (geometry is Hatch) obj = new HatchObject();
      else if (geometry is Mesh) obj = new MeshObject();
      else if (geometry is InstanceReferenceGeometry) obj = new InstanceObject();
      else if (geometry is SubD) obj = new SubDObject();
      else if (geometry is Extrusion) obj = new ExtrusionObject();
      else if (geometry is ClippingPlaneSurface) obj = new ClippingPlaneObject();
      else obj = CreateMore(geometry) ?? new RhinoObject();
      obj.m_geometry = geometry;
      return obj;
    }
    /// <summary>Kinds of objects added by other stand-in files: each registers its factory here.</summary>
    internal static readonly List<Func<GeometryBase, RhinoObject>> ObjectFactories = new List<Func<GeometryBase, RhinoObject>>();
    static RhinoObject CreateMore(GeometryBase geometry)
    {
      foreach (var f in ObjectFactories) { var o = f(geometry); if (o != null) return o; }
      return null;
    }

    public static RhinoObject FromRuntimeSerialNumber(uint serialNumber)
    {
      s_by_serial.TryGetValue(serialNumber, out var obj);
      return obj;
    }

    public uint RuntimeSerialNumber { get; }
    public override ModelComponentType ComponentType => ModelComponentType.ModelGeometry;
    public GeometryBase Geometry => m_geometry;
    /// <summary>Whether the history record is kept when the object is replaced (set while a command replaces it).</summary>
    internal bool CopyHistoryOnReplace { get; private set; }
    public void SetCopyHistoryOnReplace(bool bCopy) { CopyHistoryOnReplace = bCopy; }
    /// <summary>The history record the object was made with, if any.</summary>
    internal HistoryRecord m_history;
    public bool HasHistoryRecord() { return m_history != null; }
    public bool DeleteHistoryRecord() { bool had = m_history != null; m_history = null; return had; }
    public bool SetHistory(HistoryRecord history) { if (history == null) return false; m_history = history; return true; }
    /// <summary>A handle to the object, read back by the host's native calls.</summary>
    internal IntPtr ConstPointer() { return Runtime.Interop.RhinoObjectConstPointer(this); }
    internal IntPtr NonConstPointer_I_KnowWhatImDoing() { return Runtime.Interop.RhinoObjectConstPointer(this); }
    /// <summary>The ids of the objects the history record was made from (the objects its slots refer to).</summary>
    public Guid[] HistoryParents()
    {
      var ids = new List<Guid>();
      if (m_history == null) return ids.ToArray();
      foreach (var value in m_history.m_values.Values)
      {
        var id = value is ObjRef r ? r.ObjectId : value is HistoryRecord.PointOnObject p ? p.Object.ObjectId : Guid.Empty;
        if (id != Guid.Empty && !ids.Contains(id)) ids.Add(id);
      }
      return ids.ToArray();
    }
    /// <summary>A copy of the object's attributes to edit (the same copy until committed); its user dictionary and user data are the object's own.</summary>
    public ObjectAttributes Attributes
    {
      get
      {
        if (m_edited_attributes == null && m_attributes != null)
        {
          // Made first, so that the copy shares them.
          _ = m_attributes.UserDictionary; _ = m_attributes.UserData;
          m_edited_attributes = m_attributes.Duplicate();
        }
        return m_edited_attributes;
      }
      set { m_edited_attributes = value; }
    }
    /// <summary>A change the object makes to its own attributes, made to the copy handed out for editing too.</summary>
    void ChangeAttributes(Action<ObjectAttributes> change) { change(m_attributes); if (m_edited_attributes != null) change(m_edited_attributes); }
    public virtual ObjectType ObjectType => m_geometry?.ObjectType ?? ObjectType.None;
    public override string Name { get { return m_attributes?.Name; } set { if (m_attributes != null) ChangeAttributes(a => a.Name = value); } }
    public override bool IsHidden => m_attributes != null && m_attributes.Mode == ObjectMode.Hidden;
    public override bool IsLocked => m_attributes != null && m_attributes.Mode == ObjectMode.Locked;
    public bool IsNormal => m_attributes == null || m_attributes.Mode == ObjectMode.Normal;
    /// <summary>Whether the object may be deleted: any live object that is not from a linked file.</summary>
    public bool IsDeletable => !IsDeleted && !IsReference;
    public bool Visible
    {
      get
      {
        if (IsDeleted || IsHidden || m_attributes == null || !m_attributes.Visible) return false;
        var layer = Document?.Layers.FindIndex(m_attributes.LayerIndex);
        return layer == null || layer.IsVisible;
      }
    }
    public bool IsInstanceDefinitionGeometry => m_attributes != null && m_attributes.Mode == ObjectMode.InstanceDefinitionObject;
    public bool IsSolid => (m_geometry as Brep)?.IsSolid ?? false;
    /// <summary>The stand-in host adds no picture frames.</summary>
    public bool IsPictureFrame => false;
    public virtual string ShortDescription(bool plural) { return plural ? ObjectType + " objects" : ObjectType + " object"; }

    /// <summary>0 = not selected, 1 = selected, 2 = selected persistently.</summary>
    public int IsSelected(bool checkSubObjects) { return m_selected; }
    public bool IsSelectable() { return IsSelectable(false, false, false, false); }
    /// <summary>The indices of the groups the object is in; null when none.</summary>
    public int[] GetGroupList() { return m_attributes?.GetGroupList(); }
    /// <summary>True when the object's geometry can be meshed: surfaces, breps, extrusions, meshes and subdivision objects.</summary>
    public bool IsMeshable(Geometry.MeshType meshType)
    {
      var g = Geometry;
      return g is Geometry.Brep || g is Geometry.Surface || g is Geometry.Extrusion || g is Geometry.Mesh || g is Geometry.SubD;
    }
    public bool IsSelectable(bool ignoreSelectionState, bool ignoreGripsState, bool ignoreLayerLocking, bool ignoreLayerVisibility)
    {
      if (IsDeleted || IsHidden || IsLocked) return false;
      if (!ignoreSelectionState && m_selected != 0) return false;
      if (!ignoreLayerVisibility && !Visible) return false;
      if (!ignoreLayerLocking)
      {
        var layer = Document?.Layers.FindIndex(m_attributes.LayerIndex);
        if (layer != null && layer.IsLocked) return false;
      }
      return true;
    }
    public int Select(bool on) { return Select(on, true); }
    public int Select(bool on, bool syncHighlight) { return Select(on, syncHighlight, true, false, false, false); }
    public int Select(bool on, bool syncHighlight, bool persistentSelect, bool ignoreGripsState, bool ignoreLayerLocking, bool ignoreLayerVisibility)
    {
      if (on)
      {
        if (IsDeleted || IsHidden || IsLocked) return 0;
        if (!ignoreLayerVisibility && !Visible) return 0;
        bool was = m_selected != 0;
        m_selected = persistentSelect ? 2 : 1;
        if (!was) Document?.RaiseSelect(this, true);
        return m_selected;
      }
      if (m_selected != 0) { m_selected = 0; Document?.RaiseSelect(this, false); }
      return 0;
    }
    public bool Highlight(bool enable) { return true; }

    readonly HashSet<ComponentIndex> m_selected_subobjects = new HashSet<ComponentIndex>();
    /// <summary>Selects a piece of the object; 0 when it cannot be, else 1 or 2 (persistent).</summary>
    public int SelectSubObject(ComponentIndex componentIndex, bool select, bool syncHighlight, bool persistentSelect)
    {
      if (IsDeleted || IsHidden || IsLocked || componentIndex.IsUnset()) return 0;
      if (select) { m_selected_subobjects.Add(componentIndex); return persistentSelect ? 2 : 1; }
      m_selected_subobjects.Remove(componentIndex);
      return 0;
    }
    public int SelectSubObject(ComponentIndex componentIndex, bool select, bool syncHighlight) { return SelectSubObject(componentIndex, select, syncHighlight, true); }
    public bool IsSubObjectSelected(ComponentIndex componentIndex) { return m_selected_subobjects.Contains(componentIndex); }
    public ComponentIndex[] GetSelectedSubObjects() { return m_selected_subobjects.Count == 0 ? null : new List<ComponentIndex>(m_selected_subobjects).ToArray(); }
    public int UnselectAllSubObjects() { int n = m_selected_subobjects.Count; m_selected_subobjects.Clear(); return n; }

    readonly HashSet<Guid> m_analysis_modes = new HashSet<Guid>();
    public bool InVisualAnalysisMode() { return m_analysis_modes.Count > 0; }
    /// <summary>The layer the object is on, in the document.</summary>
    public Layer ObjectLayer(RhinoDoc doc) { return (doc ?? Document)?.Layers.FindIndex(m_attributes.LayerIndex); }
    public bool InVisualAnalysisMode(Display.VisualAnalysisMode mode) { return mode != null && m_analysis_modes.Contains(mode.Id); }
    public bool EnableVisualAnalysisMode(Display.VisualAnalysisMode mode, bool enable)
    {
      if (mode == null || !mode.ObjectSupportsAnalysisMode(this)) return false;
      bool changed = enable ? m_analysis_modes.Add(mode.Id) : m_analysis_modes.Remove(mode.Id);
      if (changed) AnalysisModeChanged?.Invoke(this, new RhinoObjectAnalysisModeChangedEventArgs(this, mode.Id, enable));
      return true;
    }
    /// <summary>Raised when an object's visual analysis mode is turned on or off.</summary>
    public static event EventHandler<RhinoObjectAnalysisModeChangedEventArgs> AnalysisModeChanged;
    public Display.VisualAnalysisMode[] GetActiveVisualAnalysisModes()
    {
      var list = new List<Display.VisualAnalysisMode>();
      foreach (var id in m_analysis_modes) { var m = Display.VisualAnalysisMode.Find(id); if (m != null) list.Add(m); }
      return list.ToArray();
    }

    internal string m_hide_group;
    /// <summary>The name of the group the object was hidden with, or null.</summary>
    public string HideGroupName => IsHidden ? m_hide_group : null;
    public void RemoveHideGroup() { m_hide_group = null; }
    /// <summary>The name the object was locked under by the host's Lock command, or null.</summary>
    internal string m_lock_group;
    public bool IsHighlighted(bool checkSubObjects) { return m_selected != 0; }

    public bool CommitChanges()
    {
      if (Document == null) return false;
      Document.Objects.ModifyAttributes(this, Attributes, true);
      return true;
    }

    public virtual GeometryBase DuplicateGeometry() { return m_geometry?.Duplicate(); }

    /// <summary>The object's meshes: a mesh object's mesh, or the triangulated faces of a brep, extrusion or surface.</summary>
    public Mesh[] GetMeshes(MeshType meshType)
    {
      switch (m_geometry)
      {
        case Mesh m: return new[] { m };
        case Brep b: return Mesh.CreateFromBrep(b) ?? new Mesh[0];
        case Surface srf: var brep = srf.ToBrep(); return brep == null ? new Mesh[0] : Mesh.CreateFromBrep(brep) ?? new Mesh[0];
        default: return new Mesh[0];
      }
    }
    public Mesh[] GetMeshes() { return GetMeshes(MeshType.Render); }
    public int MeshCount(MeshType meshType, MeshingParameters parameters) { return GetMeshes(meshType).Length; }
    public int CreateMeshes(MeshType meshType, MeshingParameters parameters, bool ignoreCustomParameters) { return GetMeshes(meshType).Length; }
    /// <summary>Meshes are made from the geometry on each request and none are kept, so there is nothing to destroy.</summary>
    public void DestroyMeshes(MeshType meshType) { }
    public bool GripsOn { get; set; }
    Custom.CustomObjectGrips m_custom_grips;
    /// <summary>Puts plug-in grips on the object and turns grips on; grips already on another object are refused.</summary>
    public bool EnableCustomGrips(Custom.CustomObjectGrips customGrips)
    {
      if (customGrips == null || (customGrips.OwnerObject != null && customGrips.OwnerObject != this)) return false;
      customGrips.OwnerObject = this;
      for (int i = 0; i < customGrips.GripCount; i++) customGrips.Grip(i).OwnerId = Id;
      m_custom_grips = customGrips;
      GripsOn = true;
      return true;
    }
    /// <summary>The object's grips while they are on (control points of curves, vertices of meshes, points of clouds), else null.</summary>
    public GripObject[] GetGrips()
    {
      if (!GripsOn) return null;
      if (m_custom_grips != null) { var custom = new GripObject[m_custom_grips.GripCount]; for (int i = 0; i < custom.Length; i++) custom[i] = m_custom_grips.Grip(i); return custom; }
      if (SurfaceGrips() is NurbsSurface ns)
      {
        // Surface grips are kept while grips are on, so a move of one stays until it is committed.
        if (m_surface_grips == null)
        {
          m_surface_grips = new GripObject[ns.Points.CountU * ns.Points.CountV];
          for (int i = 0; i < ns.Points.CountU; i++) for (int j = 0; j < ns.Points.CountV; j++) { ns.Points.GetPoint(i, j, out Point3d p); m_surface_grips[i * ns.Points.CountV + j] = new SurfaceControlPointGrip(Id, i * ns.Points.CountV + j, i, j, p) { m_attributes = m_attributes }; }
        }
        return (GripObject[])m_surface_grips.Clone();
      }
      Guid classId; Point3d[] points;
      switch (m_geometry)
      {
        case Curve c: var nc = c.ToNurbsCurve(); points = new Point3d[nc.Points.Count]; for (int i = 0; i < points.Length; i++) points[i] = nc.Points[i].Location; classId = new Guid("FB76E748-B85A-4C1F-AB12-14B7ADF20EAA"); break;
        case Mesh m: points = m.Vertices.ToPoint3dArray(); classId = new Guid("637FC265-058E-4a2b-A58E-4E19840A1C4C"); break;
        case PointCloud pc: points = pc.GetPoints(); classId = new Guid("AB1E8666-80AB-44ca-A7DA-AAB676B275D7"); break;
        default: return new GripObject[0];
      }
      var grips = new GripObject[points.Length];
      for (int i = 0; i < points.Length; i++) grips[i] = new GripObject(Id, i, points[i]) { ClassId = classId };
      return grips;
    }
    GripObject[] m_surface_grips;
    /// <summary>The NURBS form of a surface or one-face polysurface, whose control points are its grips.</summary>
    internal NurbsSurface SurfaceGrips()
    {
      var g = m_geometry is Brep b && b.Faces.Count == 1 ? b.Faces[0].UnderlyingSurface() : m_geometry as Surface;
      return g?.ToNurbsSurface();
    }
    /// <summary>Drops the kept surface grips (after their owner changed).</summary>
    internal void ResetSurfaceGrips() { m_surface_grips = null; }
    /// <summary>The parts of a composite object as objects of their own (the faces of a polysurface), or null when it has none.</summary>
    public RhinoObject[] GetSubObjects()
    {
      if (!(m_geometry is Brep brep) || brep.Faces.Count < 2) return null;
      var parts = new List<RhinoObject>();
      foreach (var face in brep.Faces) parts.Add(new BrepObject { m_geometry = face.DuplicateFace(false), m_attributes = m_attributes });
      return parts.ToArray();
    }

    [Flags]
    public enum ObjectFrameFlags { None = 0 }
    /// <summary>The object's frame: the world plane moved to the centre of its bounding box.</summary>
    public Plane ObjectFrame() { return ObjectFrame(ObjectFrameFlags.None); }
    public Plane ObjectFrame(ObjectFrameFlags flags)
    {
      var bb = GetBoundingBox();
      var p = Plane.WorldXY;
      if (bb.IsValid) p.Origin = bb.Center;
      return p;
    }

    readonly Dictionary<int, Render.TextureMapping> m_mappings = new Dictionary<int, Render.TextureMapping>();
    public int[] GetTextureChannels() { var keys = new List<int>(m_mappings.Keys); keys.Sort(); return keys.ToArray(); }
    public bool HasTextureMapping() { return m_mappings.Count > 0; }
    public Render.TextureMapping GetTextureMapping(int channel) { m_mappings.TryGetValue(channel, out var m); return m; }
    public Render.TextureMapping GetTextureMapping(int channel, out Transform objectTransform)
    {
      objectTransform = Transform.Identity;
      return GetTextureMapping(channel);
    }
    public int SetTextureMapping(int channel, Render.TextureMapping tm) { return SetTextureMapping(channel, tm, Transform.Identity); }
    public int SetTextureMapping(int channel, Render.TextureMapping tm, Transform objectTransform)
    {
      if (tm == null) { m_mappings.Remove(channel); return -1; }
      m_mappings[channel] = tm;
      return channel;
    }
    /// <summary>The render material the object uses, found through its material index in the document.</summary>
    public Render.RenderMaterial RenderMaterial
    {
      get
      {
        var doc = Document;
        if (doc == null || m_attributes == null) return null;
        int index = m_attributes.MaterialSource == ObjectMaterialSource.MaterialFromLayer ? (doc.Layers.FindIndex(m_attributes.LayerIndex)?.RenderMaterialIndex ?? -1) : m_attributes.MaterialIndex;
        var material = doc.Materials.FindIndex(index);
        return material == null ? null : Render.RenderContent.FromId(doc, material.RenderMaterialInstanceId) as Render.RenderMaterial;
      }
      set
      {
        var doc = Document;
        if (doc == null || m_attributes == null) return;
        if (value == null) { ChangeAttributes(a => a.MaterialIndex = -1); return; }
        if (doc.RenderMaterials.Find(value.Id) == null) doc.RenderMaterials.Add(value);
        var m = value.ToMaterial(Render.RenderTexture.TextureGeneration.Skip);
        int index = doc.Materials.Add(m);
        ChangeAttributes(a => { a.MaterialIndex = index; a.MaterialSource = ObjectMaterialSource.MaterialFromObject; });
      }
    }
    /// <summary>The gumball frame the object gets with the gumball's current alignment (world): world axes at the centre of its box.</summary>
    public bool TryGetGumballFrameForCurrentAlignment(ref UI.Gumball.GumballFrame frame)
    {
      var box = m_geometry?.GetBoundingBox(true) ?? BoundingBox.Unset;
      if (!box.IsValid) return false;
      var plane = Plane.WorldXY;
      plane.Origin = box.Center;
      frame.Plane = plane;
      return true;
    }
    /// <summary>The render material of the object (the stand-in keeps one for the front, the back and every sub-object).</summary>
    public Render.RenderMaterial GetRenderMaterial(bool frontMaterial) { return RenderMaterial; }
    public Render.RenderMaterial GetRenderMaterial(ComponentIndex componentIndex) { return RenderMaterial; }
    /// <summary>Sub-objects (faces) with materials of their own: the stand-in keeps none.</summary>
    public bool HasSubobjectMaterials => false;
    public ComponentIndex[] SubobjectMaterialComponents => new ComponentIndex[0];
    /// <summary>The document material the object is drawn with (from the object or its layer), or a default one.</summary>
    public Material GetMaterial(bool frontMaterial)
    {
      var doc = Document;
      if (doc == null || m_attributes == null) return new Material();
      int index = m_attributes.MaterialSource == ObjectMaterialSource.MaterialFromLayer ? (doc.Layers.FindIndex(m_attributes.LayerIndex)?.RenderMaterialIndex ?? -1) : m_attributes.MaterialIndex;
      return doc.Materials.FindIndex(index) ?? new Material();
    }
    public BoundingBox GetBoundingBox() { return GetBoundingBox((Display.RhinoViewport)null); }
    /// <summary>The box the object takes (custom objects may answer another); the document's extents are made of these.</summary>
    protected virtual BoundingBox GetBoundingBox(Display.RhinoViewport viewport) { return m_geometry?.GetBoundingBox(true) ?? BoundingBox.Unset; }
    /// <summary>The geometry's box, transformed, grown into the given box or replacing it.</summary>
    protected virtual bool GetTightBoundingBox(ref BoundingBox tightBox, bool growBox, Transform xform)
    {
      if (m_geometry == null) return false;
      var bb = m_geometry.GetBoundingBox(xform);
      if (growBox && tightBox.IsValid) tightBox.Union(bb); else tightBox = bb;
      return true;
    }
    /// <summary>Draws the object: the stand-in draws nothing.</summary>
    protected virtual void OnDraw(Display.DrawEventArgs e) { }

    public override string ToString() { return ShortDescription(false) + " " + Id; }
  }
}
