// Stand-in for the CAD host's document: it keeps its objects in memory.
namespace Rhino
{
  public class RhinoDoc
  {
    static RhinoDoc s_active;

    public static RhinoDoc ActiveDoc
    {
      get { return s_active ?? (s_active = new RhinoDoc()); }
      set { s_active = value; }
    }

    public string Name { get; set; }

    static readonly System.Collections.Generic.List<RhinoDoc> s_docs = new System.Collections.Generic.List<RhinoDoc>();
    static uint s_next_serial = 1;

    public RhinoDoc() : this(false) { }

    RhinoDoc(bool headless)
    {
      IsHeadless = headless;
      RuntimeSerialNumber = s_next_serial++;
      s_docs.Add(this);
      Layers = new DocObjects.Tables.LayerTable(this);
      Objects = new DocObjects.Tables.ObjectTable(this);
      Views = new DocObjects.Tables.ViewTable(this);
    }

    /// <summary>A new empty document that is not shown; the template is not read.</summary>
    public static RhinoDoc CreateHeadless(string file3dmTemplatePath) { return new RhinoDoc(true); }
    public static RhinoDoc FromRuntimeSerialNumber(uint serialNumber) { return s_docs.Find(d => d.RuntimeSerialNumber == serialNumber); }
    public uint RuntimeSerialNumber { get; }
    public DocObjects.Tables.ObjectTable Objects { get; }
    public DocObjects.Tables.LayerTable Layers { get; }
    public DocObjects.Tables.ViewTable Views { get; }
    DocObjects.Tables.LinetypeTable m_linetypes;
    public DocObjects.Tables.LinetypeTable Linetypes => m_linetypes ?? (m_linetypes = new DocObjects.Tables.LinetypeTable(this));
    DocObjects.Tables.HatchPatternTable m_hatch_patterns;
    public DocObjects.Tables.HatchPatternTable HatchPatterns => m_hatch_patterns ?? (m_hatch_patterns = new DocObjects.Tables.HatchPatternTable(this));
    DocObjects.Tables.DimStyleTable m_dimstyles;
    public DocObjects.Tables.DimStyleTable DimStyles => m_dimstyles ?? (m_dimstyles = new DocObjects.Tables.DimStyleTable(this));
    DocObjects.Tables.MaterialTable m_materials;
    public DocObjects.Tables.MaterialTable Materials => m_materials ?? (m_materials = new DocObjects.Tables.MaterialTable(this));
    DocObjects.Tables.SectionStyleTable m_section_styles;
    public DocObjects.Tables.SectionStyleTable SectionStyles => m_section_styles ?? (m_section_styles = new DocObjects.Tables.SectionStyleTable(this));
    DocObjects.Tables.InstanceDefinitionTable m_idefs;
    public DocObjects.Tables.InstanceDefinitionTable InstanceDefinitions => m_idefs ?? (m_idefs = new DocObjects.Tables.InstanceDefinitionTable(this));
    Render.RenderMaterialTable m_render_materials;
    public Render.RenderMaterialTable RenderMaterials => m_render_materials ?? (m_render_materials = new Render.RenderMaterialTable(this));
    Render.RenderTextureTable m_render_textures;
    public Render.RenderTextureTable RenderTextures => m_render_textures ?? (m_render_textures = new Render.RenderTextureTable(this));
    Render.RenderEnvironmentTable m_render_environments;
    public Render.RenderEnvironmentTable RenderEnvironments => m_render_environments ?? (m_render_environments = new Render.RenderEnvironmentTable(this));
    Render.RenderSettings m_render_settings;
    public Render.RenderSettings RenderSettings { get { return m_render_settings ?? (m_render_settings = new Render.RenderSettings(this)); } set { m_render_settings = value; } }
    DocObjects.Tables.LightTable m_lights;
    public DocObjects.Tables.LightTable Lights => m_lights ?? (m_lights = new DocObjects.Tables.LightTable(this));
    DocObjects.Tables.ManifestTable m_manifest;
    public DocObjects.Tables.ManifestTable Manifest => m_manifest ?? (m_manifest = new DocObjects.Tables.ManifestTable(this));
    DocObjects.Tables.GroupTable m_groups;
    public DocObjects.Tables.GroupTable Groups => m_groups ?? (m_groups = new DocObjects.Tables.GroupTable(this));
    DocObjects.Tables.StringTable m_strings;
    public DocObjects.Tables.StringTable Strings => m_strings ?? (m_strings = new DocObjects.Tables.StringTable(this));
    public string Path { get; set; }
    public DocObjects.ActiveSpace ActiveSpace { get; set; } = DocObjects.ActiveSpace.ModelSpace;
    /// <summary>Attributes for a new object: the current layer.</summary>
    public DocObjects.ObjectAttributes CreateDefaultAttributes() { return new DocObjects.ObjectAttributes { LayerIndex = Layers.CurrentLayerIndex }; }
    public bool Modified { get; set; }
    /// <summary>A headless document is shown in no window, so it has no views.</summary>
    public bool IsHeadless { get; }

    /// <summary>Writes the document to a file through the export plug-in for the file's extension.</summary>
    public bool Export(string filePath) { return WriteFile(filePath, new FileIO.FileWriteOptions()); }
    public bool WriteFile(string path, FileIO.FileWriteOptions options) { return PlugIns.FileExportPlugIn.WriteDocument(this, path, options); }
    public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
    public UnitSystem PageUnitSystem { get; set; } = UnitSystem.Millimeters;
    public double ModelAbsoluteTolerance { get; set; } = 0.001;
    public double ModelRelativeTolerance { get; set; } = 0.01;
    public double ModelAngleToleranceRadians { get; set; } = RhinoMath.ToRadians(1.0);
    public double ModelAngleToleranceDegrees { get { return RhinoMath.ToDegrees(ModelAngleToleranceRadians); } set { ModelAngleToleranceRadians = RhinoMath.ToRadians(value); } }
    public double PageAbsoluteTolerance { get; set; } = 0.001;

    int m_undo_serial;
    public uint BeginUndoRecord(string description) { return (uint)(++m_undo_serial); }
    public bool EndUndoRecord(uint undoRecordSerialNumber) { return undoRecordSerialNumber != 0; }

    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> AddRhinoObject;
    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> UndeleteRhinoObject;
    public static event System.EventHandler<DocumentEventArgs> DocumentPropertiesChanged;
    public static event System.EventHandler<DocumentEventArgs> ActiveDocumentChanged;
    public static event System.EventHandler<DocumentEventArgs> NewDocument;
    public static event System.EventHandler<DocumentEventArgs> CloseDocument;
    internal void RaiseDocumentPropertiesChanged() { DocumentPropertiesChanged?.Invoke(this, new DocumentEventArgs(this)); }
    /// <summary>The documents created so far.</summary>
    public static RhinoDoc[] OpenDocuments() { return s_docs.ToArray(); }
    public static RhinoDoc[] OpenDocuments(bool includeHeadless) { return s_docs.FindAll(d => includeHeadless || !d.IsHeadless).ToArray(); }
    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> DeleteRhinoObject;
    public static event System.EventHandler<DocObjects.RhinoReplaceObjectEventArgs> ReplaceRhinoObject;
    public static event System.EventHandler<DocObjects.RhinoModifyObjectAttributesEventArgs> ModifyObjectAttributes;
    public static event System.EventHandler<DocObjects.RhinoObjectSelectionEventArgs> SelectObjects;
    public static event System.EventHandler<DocObjects.RhinoObjectSelectionEventArgs> DeselectObjects;
    public static event System.EventHandler<DocObjects.RhinoDeselectAllObjectsEventArgs> DeselectAllObjects;

    internal void RaiseAdd(DocObjects.RhinoObject obj) { AddRhinoObject?.Invoke(this, new DocObjects.RhinoObjectEventArgs(obj)); }
    internal void RaiseDelete(DocObjects.RhinoObject obj) { DeleteRhinoObject?.Invoke(this, new DocObjects.RhinoObjectEventArgs(obj)); }
    internal void RaiseReplace(DocObjects.RhinoObject oldObject, DocObjects.RhinoObject newObject) { ReplaceRhinoObject?.Invoke(this, new DocObjects.RhinoReplaceObjectEventArgs(this, oldObject, newObject)); }
    internal void RaiseModifyAttributes(DocObjects.RhinoObject obj, DocObjects.ObjectAttributes oldAttributes, DocObjects.ObjectAttributes newAttributes)
    { ModifyObjectAttributes?.Invoke(this, new DocObjects.RhinoModifyObjectAttributesEventArgs(this, obj, oldAttributes, newAttributes)); }
    internal void RaiseSelect(DocObjects.RhinoObject obj, bool selected)
    {
      var args = new DocObjects.RhinoObjectSelectionEventArgs(this, selected, new[] { obj });
      if (selected) SelectObjects?.Invoke(this, args); else DeselectObjects?.Invoke(this, args);
    }
    internal void RaiseDeselectAll(int count) { DeselectAllObjects?.Invoke(this, new DocObjects.RhinoDeselectAllObjectsEventArgs(this, count)); }
  }
}
