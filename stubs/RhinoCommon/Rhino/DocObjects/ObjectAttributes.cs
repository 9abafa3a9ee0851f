// Stand-in for the host's object attributes: name, layer, colour, mode, user strings.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;

namespace Rhino.DocObjects
{
  public class ObjectAttributes : Runtime.CommonObject
  {
    Dictionary<string, string> m_user_strings = new Dictionary<string, string>();
    List<int> m_groups = new List<int>();

    public ObjectAttributes() { Visible = true; ObjectColor = Color.Black; PlotWeight = 0; WireDensity = 1; }

    public Guid ObjectId { get; set; }
    public string Name { get; set; }
    public int LayerIndex { get; set; }
    public Color ObjectColor { get; set; }
    /// <summary>The colour the object is drawn with: its own, or its layer's.</summary>
    public Color DrawColor(RhinoDoc document, Guid viewportId) { return DrawColor(document); }
    public Color DrawColor(RhinoDoc document)
    {
      // Every colour source other than ColorFromObject, including ColorFromMaterial and
      // ColorFromParent, gives the layer colour in this stub, or the object's own colour when the
      // layer is not found; RhinoCommon takes the material's colour for ColorFromMaterial.
      if (ColorSource == ObjectColorSource.ColorFromObject) return ObjectColor;
      var layer = document?.Layers.FindIndex(LayerIndex);
      return layer?.Color ?? ObjectColor;
    }
    public ObjectColorSource ColorSource { get; set; }
    public ObjectMode Mode { get; set; }
    public bool Visible { get; set; }
    public int DisplayOrder { get; set; }
    public int LinetypeIndex { get; set; } = -1;
    public int MaterialIndex { get; set; } = -1;
    public double PlotWeight { get; set; }
    public int WireDensity { get; set; }
    public Guid ViewportId { get; set; }
    public ActiveSpace Space { get; set; } = ActiveSpace.ModelSpace;
    internal System.Collections.Generic.HashSet<Guid> m_active_in_viewports;
    /// <summary>Makes the object shown only in the listed viewports.</summary>
    public void AddActiveInViewportOverride(Guid viewportId) { (m_active_in_viewports ?? (m_active_in_viewports = new HashSet<Guid>())).Add(viewportId); }
    public void AddActiveInViewportOverride(Guid viewportId, bool redraw) { AddActiveInViewportOverride(viewportId); }
    public bool HasActiveInViewportOverride(Guid viewportId) { return m_active_in_viewports != null && m_active_in_viewports.Contains(viewportId); }
    /// <summary>Removes the viewport's "active in viewport" override; true when there was one.</summary>
    public bool RemoveActiveInViewportOverride(Guid viewportId, bool redraw)
    {
      return m_active_in_viewports != null && m_active_in_viewports.Remove(viewportId);
    }
    public string Url { get; set; }
    public ObjectLinetypeSource LinetypeSource { get; set; }
    public SectionLabelStyle ClippingPlaneLabelStyle { get; set; } = SectionLabelStyle.None;
    Geometry.Plane m_object_frame = Geometry.Plane.Unset;
    /// <summary>The object's frame: the one set, else the world XY plane.</summary>
    public Geometry.Plane ObjectFrame() { return m_object_frame.IsValid ? m_object_frame : Geometry.Plane.WorldXY; }
    public Geometry.Plane ObjectFrame(Geometry.ComponentIndex ci) { return ObjectFrame(); }
    public void SetObjectFrame(Geometry.Plane plane) { m_object_frame = plane; }
    public void SetObjectFrame(Geometry.Transform xform) { var p = Geometry.Plane.WorldXY; p.Transform(xform); m_object_frame = p; }
    public double LinetypePatternScale { get; set; } = 1.0;
    public ObjectPlotWeightSource PlotWeightSource { get; set; }
    public ObjectPlotColorSource PlotColorSource { get; set; }
    public Color PlotColor { get; set; } = Color.Black;
    public ObjectMaterialSource MaterialSource { get; set; }
    Render.RenderMaterial m_render_material;
    /// <summary>The render material of the object: setting one of a document gives the object, as its own material, the
    /// document material that shows it (added when the document has none); null puts the object back on its layer's
    /// material.</summary>
    public Render.RenderMaterial RenderMaterial
    {
      get
      {
        var doc = m_render_material?.Document;
        return doc != null && MaterialSource == ObjectMaterialSource.MaterialFromObject && MaterialIndex >= 0 && MaterialIndex < doc.Materials.Count
          && doc.Materials[MaterialIndex].RenderMaterialInstanceId == m_render_material.Id ? m_render_material : null;
      }
      set
      {
        m_render_material = value;
        var doc = value?.Document;
        if (doc == null) { MaterialIndex = -1; MaterialSource = ObjectMaterialSource.MaterialFromLayer; return; }
        int index = -1;
        for (int i = 0; i < doc.Materials.Count && index < 0; i++)
          if (!doc.Materials[i].IsDeleted && doc.Materials[i].RenderMaterialInstanceId == value.Id) index = i;
        MaterialIndex = index >= 0 ? index : doc.Materials.Add(value.ToMaterial(Render.RenderTexture.TextureGeneration.Disallow));
        MaterialSource = ObjectMaterialSource.MaterialFromObject;
      }
    }
    public bool CastsShadows { get; set; } = true;
    public bool ReceivesShadows { get; set; } = true;
    public ObjectDecoration ObjectDecoration { get; set; }
    public ObjectSectionAttributesSource SectionAttributesSource { get; set; }
    public int SectionStyleIndex { get; set; } = -1;
    public Color HatchBackgroundFillColor { get; set; } = Color.Empty;
    public Color HatchBackgroundFillPrintColor { get; set; } = Color.Empty;
    public bool HatchBoundaryVisible { get; set; }
    public Color HatchBoundaryColor { get; set; } = Color.Black;
    public Color HatchBoundaryPlotColor { get; set; } = Color.Black;
    public Input.Custom.ItemColorSource HatchBoundaryColorSource { get; set; }
    public Input.Custom.ItemColorSource HatchBoundaryPlotColorSource { get; set; }
    public double HatchBoundaryPlotWeightMillimeters { get; set; }
    public ObjectPlotWeightSource HatchBoundaryPlotWeightSource { get; set; }

    Linetype m_custom_linetype;
    /// <summary>A linetype kept with the object instead of one from the document table.</summary>
    public Linetype GetCustomLinetype() { return m_custom_linetype?.Duplicate(); }
    public void SetCustomLinetype(Linetype linetype) { m_custom_linetype = linetype?.Duplicate(); }
    public void RemoveCustomLinetype() { m_custom_linetype = null; }
    SectionStyle m_custom_section_style;
    public SectionStyle GetCustomSectionStyle() { return m_custom_section_style?.Duplicate(); }
    public void SetCustomSectionStyle(SectionStyle sectionStyle) { m_custom_section_style = sectionStyle?.Duplicate(); }
    public void RemoveCustomSectionStyle() { m_custom_section_style = null; }

    Dictionary<Guid, Guid> m_display_mode_overrides;
    /// <summary>The display mode id used for the object in the viewport (Guid.Empty for every viewport).</summary>
    public bool SetDisplayModeOverride(Display.DisplayModeDescription mode) { return SetDisplayModeOverride(mode, Guid.Empty); }
    public bool SetDisplayModeOverride(Display.DisplayModeDescription mode, Guid rhinoViewportId)
    {
      if (mode == null) return false;
      (m_display_mode_overrides ?? (m_display_mode_overrides = new Dictionary<Guid, Guid>()))[rhinoViewportId] = mode.Id;
      return true;
    }
    public Guid GetDisplayModeOverride(Guid viewportId)
    {
      if (m_display_mode_overrides == null) return Guid.Empty;
      if (m_display_mode_overrides.TryGetValue(viewportId, out var id) || m_display_mode_overrides.TryGetValue(Guid.Empty, out id)) return id;
      return Guid.Empty;
    }
    public bool HasDisplayModeOverride(Guid viewportId) { return GetDisplayModeOverride(viewportId) != Guid.Empty; }
    public void RemoveDisplayModeOverride() { m_display_mode_overrides = null; }
    public void RemoveDisplayModeOverride(Guid rhinoViewportId) { m_display_mode_overrides?.Remove(rhinoViewportId); }

    public Geometry.MeshingParameters CustomMeshingParameters { get; set; }
    public bool SetCustomMeshingParameters(Geometry.MeshingParameters mp) { CustomMeshingParameters = mp; return true; }
    public void DisableCustomMeshingParameters() { CustomMeshingParameters = null; }

    public bool SetUserStrings(NameValueCollection strings) { return SetUserStrings(strings, true); }
    public bool SetUserStrings(System.Collections.Generic.IEnumerable<System.Collections.Generic.KeyValuePair<string, string>> strings) { if (strings != null) foreach (var pair in strings) SetUserString(pair.Key, pair.Value); return true; }
    public bool SetUserStrings(NameValueCollection strings, bool append)
    {
      if (!append) m_user_strings.Clear();
      if (strings != null) foreach (string k in strings.AllKeys) SetUserString(k, strings[k]);
      return true;
    }
    public bool IsInstanceDefinitionObject => Mode == ObjectMode.InstanceDefinitionObject;

    public int GroupCount => m_groups.Count;
    public int[] GetGroupList() { return m_groups.Count == 0 ? null : m_groups.ToArray(); }
    public void AddToGroup(int groupIndex) { if (!m_groups.Contains(groupIndex)) m_groups.Add(groupIndex); }
    public void RemoveFromGroup(int groupIndex) { m_groups.Remove(groupIndex); }
    public void RemoveFromAllGroups() { m_groups.Clear(); }

    public bool SetUserString(string key, string value)
    {
      if (value == null) m_user_strings.Remove(key); else m_user_strings[key] = value;
      return true;
    }
    public string GetUserString(string key) { m_user_strings.TryGetValue(key, out var v); return v; }
    public int UserStringCount => m_user_strings.Count;
    public NameValueCollection GetUserStrings()
    {
      var c = new NameValueCollection();
      foreach (var kv in m_user_strings) c.Add(kv.Key, kv.Value);
      return c;
    }
    public bool DeleteUserString(string key) { return m_user_strings.Remove(key); }
    public void DeleteAllUserStrings() { m_user_strings.Clear(); }

    // Which clipping planes clip the object: all (no list), none (an empty inclusion list), or the listed ones (or all but them).
    System.Guid[] m_clip_ids;
    bool m_clip_is_exclusion;
    public void SetClipParticipationForAll() { m_clip_ids = null; m_clip_is_exclusion = false; }
    public void SetClipParticipationForNone() { m_clip_ids = new System.Guid[0]; m_clip_is_exclusion = false; }
    public void SetClipParticipationList(System.Collections.Generic.IEnumerable<System.Guid> clippingPlaneIds) { SetClipParticipationList(clippingPlaneIds, false); }
    public void SetClipParticipationList(System.Collections.Generic.IEnumerable<System.Guid> clippingPlaneIds, bool isExclusionList)
    {
      m_clip_ids = clippingPlaneIds == null ? null : System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Distinct(clippingPlaneIds));
      m_clip_is_exclusion = m_clip_ids != null && isExclusionList;
    }
    /// <summary>The listed clipping planes; null when all clip the object.</summary>
    public System.Guid[] ClipParticipationList(out bool isExclusionList)
    {
      isExclusionList = m_clip_is_exclusion;
      return m_clip_ids == null ? null : (System.Guid[])m_clip_ids.Clone();
    }
    public ObjectClipParticipationSource ClipParticipationSource { get; set; }
    /// <summary>The section style the object is drawn with: its own, its parent's, its layer's or the sectioner's.</summary>
    public SectionStyle ComputedSectionStyle(RhinoDoc doc, ObjectAttributes parentAttributes, bool fromSectioner, Guid sectionerId)
    {
      switch (SectionAttributesSource)
      {
        case ObjectSectionAttributesSource.FromObject:
          return m_custom_section_style?.Duplicate() ?? (SectionStyleIndex >= 0 ? doc?.SectionStyles.FindIndex(SectionStyleIndex)?.Duplicate() : null);
        case ObjectSectionAttributesSource.FromParent:
          if (parentAttributes != null && parentAttributes != this) return parentAttributes.ComputedSectionStyle(doc, null, fromSectioner, sectionerId);
          break;
        case ObjectSectionAttributesSource.FromSectioner:
          var sectioner = doc?.Objects.FindId(sectionerId);
          if (sectioner?.Attributes != null && sectioner.Attributes != this) return sectioner.Attributes.ComputedSectionStyle(doc, null, fromSectioner, Guid.Empty);
          break;
      }
      var layer = doc?.Layers.FindIndex(LayerIndex);
      if (layer == null) return null;
      return layer.GetCustomSectionStyle() ?? (layer.SectionStyleIndex >= 0 ? doc.SectionStyles.FindIndex(layer.SectionStyleIndex)?.Duplicate() : null);
    }

    public ObjectAttributes Duplicate()
    {
      // MemberwiseClone leaves the display mode override dictionary shared, so a duplicate and
      // this instance see each other's override changes in this stub, unlike RhinoCommon, where a
      // duplicate's attributes are independent.
      var a = (ObjectAttributes)MemberwiseClone();
      a.m_user_strings = new Dictionary<string, string>(m_user_strings);
      a.m_groups = new List<int>(m_groups);
      if (m_active_in_viewports != null) a.m_active_in_viewports = new HashSet<Guid>(m_active_in_viewports);
      if (m_decals != null) a.m_decals = m_decals.Duplicate();
      return a;
    }
    Render.Decals m_decals;
    /// <summary>The decals on the object; a duplicate of the attributes has copies of them.</summary>
    public Render.Decals Decals => m_decals ?? (m_decals = new Render.Decals());
  }
}
