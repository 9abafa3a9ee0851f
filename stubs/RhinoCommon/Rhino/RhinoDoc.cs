// Stand-in for the CAD host's document: it keeps its objects in memory.
namespace Rhino
{
  public class RhinoDoc : System.IDisposable
  {
    static RhinoDoc s_active;

    /// <summary>A document reference handed out by the host may be disposed; the document itself stays open. A headless
    /// document belongs to its creator and closes (told only to the watchers that see headless documents).</summary>
    public void Dispose() { if (IsHeadless && s_docs.Remove(this)) EventWatcher.RaiseClose(this); }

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
      // A new (not headless) document is announced, as the host does for File New.
      if (!headless) NewDocument?.Invoke(null, new DocumentEventArgs(this));
      EventWatcher.RaiseNew(this);
    }

    /// <summary>A new empty document that is not shown; the template is not read.</summary>
    public static RhinoDoc CreateHeadless(string file3dmTemplatePath) { return new RhinoDoc(true); }
    /// <summary>A new headless document holding the model file's layers and objects; null when it is no model file.</summary>
    public static RhinoDoc OpenHeadless(string file3dmPath) { return OpenHeadless(file3dmPath, null); }
    /// <summary>A new headless document holding what the file import reads with the options; null when nothing reads the file.</summary>
    public static RhinoDoc OpenHeadless(string filePath, Collections.ArchivableDictionary options)
    {
      var doc = new RhinoDoc(true);
      if (doc.Import(filePath, options)) return doc;
      doc.Dispose();
      return null;
    }
    public static RhinoDoc FromRuntimeSerialNumber(uint serialNumber) { return s_docs.Find(d => d.RuntimeSerialNumber == serialNumber); }
    public uint RuntimeSerialNumber { get; }
    public DocObjects.Tables.ObjectTable Objects { get; }
    public DocObjects.Tables.LayerTable Layers { get; }
    public DocObjects.Tables.ViewTable Views { get; }
    /// <summary>The viewport user-interface objects shown over the document's views.</summary>
    public UI.ViewUserInterfaceCollection ViewUserInterface { get; } = new UI.ViewUserInterfaceCollection();
    Runtime.RuntimeDocumentData m_runtime_data;
    /// <summary>Values plug-ins keep with the document for the session.</summary>
    public Runtime.RuntimeDocumentData RuntimeData => m_runtime_data ?? (m_runtime_data = new Runtime.RuntimeDocumentData(this));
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
    /// <summary>Deletes the unused items of the tables the filter names and counts them per table.</summary>
    public PurgeStatistics Purge(PurgeFilter filter) { return PurgeStatistics.Run(this, filter); }
    DocObjects.Tables.StringTable m_strings;
    public DocObjects.Tables.StringTable Strings => m_strings ?? (m_strings = new DocObjects.Tables.StringTable(this));
    public string Path { get; set; }
    public DocObjects.ActiveSpace ActiveSpace { get; set; } = DocObjects.ActiveSpace.ModelSpace;
    /// <summary>Attributes for a new object: the current layer.</summary>
    public DocObjects.ObjectAttributes CreateDefaultAttributes() { return new DocObjects.ObjectAttributes { LayerIndex = Layers.CurrentLayerIndex }; }
    public bool Modified { get; set; }
    /// <summary>The layouts a headless document keeps (it has no views to show them): each page's view, width and height,
    /// written with the document.</summary>
    internal readonly System.Collections.Generic.List<System.Tuple<DocObjects.ViewInfo, double, double>> HeadlessLayouts = new System.Collections.Generic.List<System.Tuple<DocObjects.ViewInfo, double, double>>();
    /// <summary>A headless document is shown in no window, so it has no views.</summary>
    public bool IsHeadless { get; }

    /// <summary>Writes the document to a file through the export plug-in for the file's extension.</summary>
    public bool Export(string filePath) { return WriteFile(filePath, new FileIO.FileWriteOptions()); }
    public bool WriteFile(string path, FileIO.FileWriteOptions options)
    {
      BeginSaveDocument?.Invoke(this, new DocumentSaveEventArgs(this, path, options != null && options.WriteSelectedObjectsOnly));
      // A model file (.3dm) that no export plug-in offers is written by the stand-in's own model-file writer.
      var rc = string.Equals(System.IO.Path.GetExtension(path ?? string.Empty), ".3dm", System.StringComparison.OrdinalIgnoreCase) && !PlugIns.FileExportPlugIn.OffersExtension(".3dm")
        ? FileIO.File3dm.FromDocument(this).Write(path, null)
        : PlugIns.FileExportPlugIn.WriteDocument(this, path, options);
      EndSaveDocument?.Invoke(this, new DocumentSaveEventArgs(this, path, options != null && options.WriteSelectedObjectsOnly));
      return rc;
    }
    DocObjects.Tables.PageViewGroupTable m_page_view_groups;
    /// <summary>The groups of the document's layouts.</summary>
    public DocObjects.Tables.PageViewGroupTable PageViewGroups => m_page_view_groups ?? (m_page_view_groups = new DocObjects.Tables.PageViewGroupTable(this));
    /// <summary>Raised when a layout group is added, changed, deleted or the groups are sorted.</summary>
    public static event System.EventHandler<DocObjects.Tables.PageViewGroupTableEventArgs> PageViewGroupTableEvent;
    internal static void RaisePageViewGroupTableEvent(DocObjects.Tables.PageViewGroupTableEventArgs e) { PageViewGroupTableEvent?.Invoke(e.Document, e); }
    /// <summary>The custom undo steps added to the open undo record, with their handlers (the stand-in runs no undo).</summary>
    internal readonly System.Collections.Generic.List<System.Tuple<string, System.EventHandler<Commands.CustomUndoEventArgs>>> CustomUndoEvents = new System.Collections.Generic.List<System.Tuple<string, System.EventHandler<Commands.CustomUndoEventArgs>>>();
    public bool AddCustomUndoEvent(string actionDescription, System.EventHandler<Commands.CustomUndoEventArgs> undoHandler)
    {
      if (undoHandler == null || !UndoRecordingEnabled) return false;
      CustomUndoEvents.Add(System.Tuple.Create(actionDescription, undoHandler));
      return true;
    }
    public static event System.EventHandler<DocumentSaveEventArgs> BeginSaveDocument;
    public static event System.EventHandler<DocumentSaveEventArgs> EndSaveDocument;
    /// <summary>Exports with the options of the export: through the loaded export plug-in that offers the extension, else, for STL, through the stand-in's own writer.</summary>
    public bool Export(string filePath, Collections.ArchivableDictionary options)
    {
      var extension = System.IO.Path.GetExtension(filePath ?? string.Empty);
      if (PlugIns.FileExportPlugIn.OffersExtension(extension)) return WriteFile(filePath, new FileIO.FileWriteOptions());
      if (string.Equals(extension, ".stl", System.StringComparison.OrdinalIgnoreCase))
        return FileIO.StlWriter.Write(filePath, this, !(options != null && options.TryGetValue("BinaryFile", out var binary) && binary is bool b && !b));
      RhinoApp.WriteLine("No export plug-in writes {0} files.", extension);
      return false;
    }
    /// <summary>Adds what the file holds to the document, read with the default options.</summary>
    public bool Import(string filePath) { return Import(filePath, null); }
    /// <summary>Adds what the file holds to the document, read with the import's options: STL through the stand-in's own reader,
    /// a model file's layers (by name) and objects through the stand-in's model-file reader.</summary>
    public bool Import(string filePath, Collections.ArchivableDictionary options)
    {
      var extension = System.IO.Path.GetExtension(filePath ?? string.Empty);
      if (string.Equals(extension, ".3dm", System.StringComparison.OrdinalIgnoreCase))
      {
        var geometry = new System.Collections.Generic.List<Geometry.GeometryBase>();
        var read = new System.Collections.Generic.List<DocObjects.ObjectAttributes>();
        if (!ReadModelObjects(filePath, geometry, read)) return false;
        for (int i = 0; i < geometry.Count; i++) Objects.Add(geometry[i], read[i]);
        return true;
      }
      if (!string.Equals(extension, ".stl", System.StringComparison.OrdinalIgnoreCase))
      {
        RhinoApp.WriteLine("No import plug-in reads {0} files.", extension);
        return false;
      }
      bool Option(string key, bool byDefault) { return options != null && options.TryGetValue(key, out var v) && v is bool b ? b : byDefault; }
      var meshes = FileIO.StlReader.Read(filePath, Option("Weld", true), Option("SplitDisjointMeshes", false));
      if (meshes == null) return false;
      var attributes = CreateDefaultAttributes();
      if (Option("UseFileNameAsObjectName", false)) attributes.Name = System.IO.Path.GetFileNameWithoutExtension(filePath);
      foreach (var mesh in meshes) Objects.AddMesh(mesh, attributes);
      return true;
    }
    /// <summary>A model file's objects and their attributes, read through the stand-in's model-file reader; the file's layers
    /// are matched by name to the document's (added when missing). False when the file is no model file.</summary>
    internal bool ReadModelObjects(string filePath, System.Collections.Generic.List<Geometry.GeometryBase> geometry, System.Collections.Generic.List<DocObjects.ObjectAttributes> attributes)
    {
      var file = FileIO.File3dm.Read(filePath);
      if (file == null) return false;
      var layers = new System.Collections.Generic.List<int>();
      foreach (var layer in file.AllLayers) layers.Add(Layers.FindName(layer.Name)?.Index ?? Layers.Add(layer.Name, layer.Color));
      foreach (var item in file.Objects)
      {
        var read = item.Attributes?.Duplicate() ?? CreateDefaultAttributes();
        read.LayerIndex = read.LayerIndex >= 0 && read.LayerIndex < layers.Count ? layers[read.LayerIndex] : Layers.CurrentLayerIndex;
        geometry.Add(item.Geometry.Duplicate());
        attributes.Add(read);
      }
      return true;
    }
    /// <summary>Writes the model as a model file: through the export plug-in that offers the extension, else through the stand-in's own model-file writer.</summary>
    public bool Write3dmFile(string path, FileIO.FileWriteOptions options) { return WriteFile(path, options ?? new FileIO.FileWriteOptions()); }
    public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
    /// <summary>The web address of the model and its description, written with the model.</summary>
    public void SetModelUrl(string url, string description) { ModelUrl = url; ModelUrlDescription = description; }
    public string ModelUrl { get; private set; }
    public string ModelUrlDescription { get; private set; }
    /// <summary>Decimal places shown for model distances.</summary>
    public int ModelDistanceDisplayPrecision { get; set; } = 3;
    /// <summary>The number with the model's distance display precision.</summary>
    public string FormatNumber(double value) { return value.ToString("F" + ModelDistanceDisplayPrecision, System.Globalization.CultureInfo.InvariantCulture); }
    string[] m_custom_unit_names = new string[2];
    double[] m_custom_meters = { 1.0, 1.0 };
    /// <summary>The custom unit of model (true) or page space: its name and size in meters.</summary>
    public bool GetCustomUnitSystem(bool modelUnits, out string customUnitName, out double metersPerCustomUnit)
    {
      int i = modelUnits ? 0 : 1;
      customUnitName = m_custom_unit_names[i]; metersPerCustomUnit = m_custom_meters[i];
      return (modelUnits ? ModelUnitSystem : PageUnitSystem) == UnitSystem.CustomUnits;
    }
    public void SetCustomUnitSystem(bool modelUnits, string customUnitName, double metersPerCustomUnit, bool scale)
    {
      int i = modelUnits ? 0 : 1;
      double oldMeters = modelUnits ? ModelMetersPerUnit : RhinoMath.MetersPerUnit(PageUnitSystem);
      m_custom_unit_names[i] = customUnitName; m_custom_meters[i] = metersPerCustomUnit;
      if (modelUnits) { ModelUnitSystem = UnitSystem.CustomUnits; if (scale && metersPerCustomUnit > 0) ScaleObjects(oldMeters / metersPerCustomUnit); }
      else PageUnitSystem = UnitSystem.CustomUnits;
    }
    /// <summary>True when the model (or page) unit is a metric one; a custom unit counts as metric when it is a power of ten of a meter.</summary>
    public bool IsMetricUnitSystem(bool modelUnits)
    {
      var units = modelUnits ? ModelUnitSystem : PageUnitSystem;
      switch (units)
      {
        case UnitSystem.Angstroms: case UnitSystem.Nanometers: case UnitSystem.Microns: case UnitSystem.Millimeters:
        case UnitSystem.Centimeters: case UnitSystem.Decimeters: case UnitSystem.Meters: case UnitSystem.Dekameters:
        case UnitSystem.Hectometers: case UnitSystem.Kilometers: case UnitSystem.Megameters: case UnitSystem.Gigameters:
          return true;
        case UnitSystem.CustomUnits:
          double e = System.Math.Log10(m_custom_meters[modelUnits ? 0 : 1]);
          return System.Math.Abs(e - System.Math.Round(e)) < 1e-9;
        default:
          return false;
      }
    }
    double ModelMetersPerUnit => ModelUnitSystem == UnitSystem.CustomUnits ? m_custom_meters[0] : RhinoMath.MetersPerUnit(ModelUnitSystem);
    void ScaleObjects(double factor)
    {
      if (factor == 1.0 || !(factor > 0)) return;
      var xform = Geometry.Transform.Scale(Geometry.Point3d.Origin, factor);
      foreach (var o in Objects) o.Geometry?.Transform(xform);
    }
    /// <summary>Changes the model units; with scale, objects keep their real size.</summary>
    public void AdjustModelUnitSystem(UnitSystem newUnitSystem, bool scale)
    {
      double factor = RhinoMath.MetersPerUnit(newUnitSystem) > 0 ? ModelMetersPerUnit / RhinoMath.MetersPerUnit(newUnitSystem) : 1.0;
      ModelUnitSystem = newUnitSystem;
      if (scale) ScaleObjects(factor);
    }
    public void AdjustPageUnitSystem(UnitSystem newUnitSystem, bool scale) { PageUnitSystem = newUnitSystem; }
    public LengthUnit PageUnits => LengthUnit.FromKnownUnitSystem(PageUnitSystem);
    /// <summary>Checks every object's geometry and prints each one that is not valid, a summary and the count of each table;
    /// the number of objects not valid (the stand-in repairs nothing).</summary>
    public int Audit(FileIO.TextLog textLog, bool attemptRepair)
    {
      int objects = 0, invalid = 0;
      foreach (var obj in Objects)
      {
        objects++;
        if (obj.Geometry != null && !obj.Geometry.IsValid) { invalid++; textLog?.Print("Object {0} ({1}) is not valid.\n", obj.Id, obj.ObjectType); }
      }
      if (textLog == null) return invalid;
      textLog.Print("Audit Summary:\n");
      textLog.Print("\t{0} objects checked; {1} not valid.\n", objects, invalid);
      textLog.Print("Table tally:\n");
      textLog.Print("\tLayers: {0}\n", System.Linq.Enumerable.Count(Layers));
      textLog.Print("\tObjects: {0}\n", objects);
      return invalid;
    }
    /// <summary>The image files the document's textures use (full paths as stored); with onlyMissing, those not found on disk.</summary>
    public string[] GetEmbeddedFilesList(bool onlyMissing)
    {
      return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(
        System.Linq.Enumerable.Distinct(System.Linq.Enumerable.Where(System.Linq.Enumerable.Select(RenderTextures, t => t.Filename), f => !string.IsNullOrEmpty(f)), System.StringComparer.OrdinalIgnoreCase),
        f => !onlyMissing || string.IsNullOrEmpty(Render.Utilities.FindFile(this, f))));
    }
    /// <summary>The model's unit; setting it changes the unit only (objects keep their coordinates).</summary>
    public LengthUnit ModelUnits
    {
      get { return ModelUnitSystem == UnitSystem.CustomUnits ? LengthUnit.FromCustomUnitSystem(m_custom_unit_names[0], m_custom_meters[0], UnitSystem.Meters) : LengthUnit.FromKnownUnitSystem(ModelUnitSystem); }
      set
      {
        if (value.UnitSystem == UnitSystem.CustomUnits) { m_custom_unit_names[0] = value.Name; m_custom_meters[0] = value.MetersPerUnit; }
        ModelUnitSystem = value.UnitSystem;
      }
    }
    /// <summary>Ends the get that waits for input so that it runs again: the stand-in's gets read typed items and never wait, so there is none.</summary>
    public void TimeoutActiveGet() { }
    public string GetUnitSystemName(bool modelUnits, bool capitalize, bool singular, bool abbreviate)
    {
      return UnitSystemName(modelUnits ? ModelUnitSystem : PageUnitSystem, capitalize, singular, abbreviate, m_custom_unit_names[modelUnits ? 0 : 1]);
    }
    internal static string UnitSystemName(UnitSystem u, bool capitalize, bool singular, bool abbreviate, string customName)
    {
      string name;
      if (u == UnitSystem.CustomUnits) name = customName ?? "custom units";
      else if (abbreviate) name = UnitAbbreviation(u);
      else { name = u.ToString().ToLowerInvariant(); if (singular && name.EndsWith("s")) name = name.Substring(0, name.Length - 1); if (name == "feet" && singular) name = "foot"; if (name == "inche") name = "inch"; }
      if (capitalize && name.Length > 0) name = char.ToUpperInvariant(name[0]) + name.Substring(1);
      return name;
    }
    internal static string UnitAbbreviation(UnitSystem u)
    {
      switch (u)
      {
        case UnitSystem.Millimeters: return "mm"; case UnitSystem.Centimeters: return "cm"; case UnitSystem.Meters: return "m";
        case UnitSystem.Kilometers: return "km"; case UnitSystem.Microns: return "um"; case UnitSystem.Inches: return "in";
        case UnitSystem.Feet: return "ft"; case UnitSystem.Yards: return "yd"; case UnitSystem.Miles: return "mi"; case UnitSystem.Decimeters: return "dm";
        default: return u.ToString().ToLowerInvariant();
      }
    }
    /// <summary>The current layer of the layer table.</summary>
    public DocObjects.Layer ActiveLayer
    {
      get { return Layers.CurrentLayer; }
      set { if (value != null) Layers.SetCurrentLayerIndex(value.Index, true); }
    }
    public DocObjects.EarthAnchorPoint EarthAnchorPoint { get; set; } = new DocObjects.EarthAnchorPoint();
    public string Notes { get; set; } = string.Empty;
    public bool IsAvailable => s_docs.Contains(this);
    public bool UndoRecordingEnabled { get; set; } = true;
    public bool UndoRecordingIsActive => m_undo_open > 0;
    int m_undo_open;
    public double ModelSpaceHatchScale { get; set; } = 1.0;
    public bool ModelSpaceHatchScalingEnabled { get; set; }
    public bool ModelSpaceAnnotationScalingEnabled { get; set; } = true;
    public bool LayoutSpaceAnnotationScalingEnabled { get; set; } = true;
    public double ModelSpaceTextScale { get; set; } = 1.0;
    public Geometry.MeshingParameterStyle MeshingParameterStyle { get; set; } = Geometry.MeshingParameterStyle.Fast;
    Geometry.MeshingParameters m_custom_meshing;
    public Geometry.MeshingParameters GetMeshingParameters(Geometry.MeshingParameterStyle style)
    {
      switch (style)
      {
        case Geometry.MeshingParameterStyle.Quality: return Geometry.MeshingParameters.QualityRenderMesh;
        case Geometry.MeshingParameterStyle.Custom: return m_custom_meshing ?? Geometry.MeshingParameters.Default;
        default: return Geometry.MeshingParameters.FastRenderMesh;
      }
    }
    public Geometry.MeshingParameters GetCurrentMeshingParameters() { return GetMeshingParameters(MeshingParameterStyle); }
    /// <summary>The meshing settings of the analysis meshes: a copy of the document's current ones, for the caller to change.</summary>
    public Geometry.MeshingParameters GetAnalysisMeshingParameters() { return new Geometry.MeshingParameters(GetCurrentMeshingParameters()); }
    public void SetCustomMeshingParameters(Geometry.MeshingParameters mp) { m_custom_meshing = mp; }
    DocObjects.Tables.NamedConstructionPlaneTable m_named_cplanes;
    public DocObjects.Tables.NamedConstructionPlaneTable NamedConstructionPlanes => m_named_cplanes ?? (m_named_cplanes = new DocObjects.Tables.NamedConstructionPlaneTable(this));
    DocObjects.Tables.NamedLayerStateTable m_named_layer_states;
    public DocObjects.Tables.NamedLayerStateTable NamedLayerStates => m_named_layer_states ?? (m_named_layer_states = new DocObjects.Tables.NamedLayerStateTable(this));
    DocObjects.Tables.NamedViewTable m_named_views;
    public DocObjects.Tables.NamedViewTable NamedViews => m_named_views ?? (m_named_views = new DocObjects.Tables.NamedViewTable(this));

    /// <summary>What happened to a worksession's reference file.</summary>
    public enum WorksessionFileChangeKind { Attached = 0, Detached = 1, Reloaded = 2 }
    public class WorksessionFileChangedEventArgs : System.EventArgs
    {
      internal WorksessionFileChangedEventArgs(RhinoDoc doc, WorksessionFileChangeKind kind, uint modelSerialNumber, string path)
      { Document = doc; ChangeKind = kind; WorksessionModelRuntimeSerialNumber = modelSerialNumber; FilePath = path; }
      public RhinoDoc Document { get; }
      public WorksessionFileChangeKind ChangeKind { get; }
      public uint WorksessionModelRuntimeSerialNumber { get; }
      public string FilePath { get; }
    }
    /// <summary>Raised when a file is attached to, detached from or reloaded in a worksession.</summary>
    public static event System.EventHandler<WorksessionFileChangedEventArgs> WorksessionFileChanged;
    internal static void RaiseWorksessionFileChanged(WorksessionFileChangedEventArgs e) { WorksessionFileChanged?.Invoke(e.Document, e); }
    public enum TextureMappingEventType { Added = 0, Deleted = 1, Undeleted = 2, Modified = 3 }
    public class TextureMappingEventArgs : System.EventArgs
    {
      internal TextureMappingEventArgs(RhinoDoc doc, TextureMappingEventType type, Render.TextureMapping oldMapping, Render.TextureMapping newMapping)
      { Document = doc; EventType = type; OldMapping = oldMapping; NewMapping = newMapping; }
      public RhinoDoc Document { get; }
      public TextureMappingEventType EventType { get; }
      public Render.TextureMapping OldMapping { get; }
      public Render.TextureMapping NewMapping { get; }
    }
    public static event System.EventHandler<TextureMappingEventArgs> TextureMappingEvent;
    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> PurgeRhinoObject;
    public static event System.EventHandler<DocObjects.RhinoTransformObjectsEventArgs> BeforeTransformObjects;
    public static event System.EventHandler<DocObjects.RhinoAfterTransformObjectsEventArgs> AfterTransformObjects;
    public static event System.EventHandler<DocumentOpenEventArgs> BeginOpenDocument;
    public static event System.EventHandler<DocumentOpenEventArgs> EndOpenDocument;
    public static event System.EventHandler<DocumentOpenEventArgs> EndOpenDocumentInitialViewUpdate;
    public UnitSystem PageUnitSystem { get; set; } = UnitSystem.Millimeters;
    public double ModelAbsoluteTolerance { get; set; } = 0.001;
    public double ModelRelativeTolerance { get; set; } = 0.01;
    public double ModelAngleToleranceRadians { get; set; } = RhinoMath.ToRadians(1.0);
    public double ModelAngleToleranceDegrees { get { return RhinoMath.ToDegrees(ModelAngleToleranceRadians); } set { ModelAngleToleranceRadians = RhinoMath.ToRadians(value); } }
    public double PageAbsoluteTolerance { get; set; } = 0.001;
    public double PageRelativeTolerance { get; set; } = 0.01;
    public double PageAngleToleranceRadians { get; set; } = RhinoMath.ToRadians(1.0);
    public int PageDistanceDisplayPrecision { get; set; } = 3;
    /// <summary>The point of the model that maps to the world origin of linked and exported models.</summary>
    public Geometry.Point3d ModelBasepoint { get; set; } = Geometry.Point3d.Origin;
    /// <summary>The stand-in keeps no undo records, so no undo or redo is ever running.</summary>
    public bool UndoActive => false;
    public bool RedoActive => false;

    int m_undo_serial;
    public uint BeginUndoRecord(string description) { m_undo_open++; return (uint)(++m_undo_serial); }
    /// <summary>The stand-in keeps no undo records, so there are none to clear.</summary>
    public void ClearUndoRecords(bool purgeDeletedObjects) { }
    public bool EndUndoRecord(uint undoRecordSerialNumber) { if (undoRecordSerialNumber == 0) return false; if (m_undo_open > 0) m_undo_open--; return true; }

    public static event System.EventHandler<DocObjects.Tables.LayerTableEventArgs> LayerTableEvent;
    internal void RaiseLayerTableEvent(DocObjects.Tables.LayerTableEventArgs e) { LayerTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.MaterialTableEventArgs> MaterialTableEvent;
    internal void RaiseMaterialTableEvent(DocObjects.Tables.MaterialTableEventArgs e) { MaterialTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.LinetypeTableEventArgs> LinetypeTableEvent;
    internal void RaiseLinetypeTableEvent(DocObjects.Tables.LinetypeTableEventArgs e) { LinetypeTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.LightTableEventArgs> LightTableEvent;
    internal void RaiseLightTableEvent(DocObjects.Tables.LightTableEventArgs e) { LightTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.InstanceDefinitionTableEventArgs> InstanceDefinitionTableEvent;
    internal void RaiseInstanceDefinitionTableEvent(DocObjects.Tables.InstanceDefinitionTableEventArgs e) { InstanceDefinitionTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.HatchPatternTableEventArgs> HatchPatternTableEvent;
    public static event System.EventHandler<DocObjects.Tables.GroupTableEventArgs> GroupTableEvent;
    internal void RaiseGroupTableEvent(DocObjects.Tables.GroupTableEventArgs e) { GroupTableEvent?.Invoke(this, e); }
    internal void RaiseHatchPatternTableEvent(DocObjects.Tables.HatchPatternTableEventArgs e) { HatchPatternTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.SectionStyleTableEventArgs> SectionStyleTableEvent;
    internal void RaiseSectionStyleTableEvent(DocObjects.Tables.SectionStyleTableEventArgs e) { SectionStyleTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.Tables.DimStyleTableEventArgs> DimensionStyleTableEvent;
    internal void RaiseDimStyleTableEvent(DocObjects.Tables.DimStyleTableEventArgs e) { DimensionStyleTableEvent?.Invoke(this, e); }
    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> AddRhinoObject;
    public static event System.EventHandler<DocObjects.RhinoObjectEventArgs> UndeleteRhinoObject;
    public static event System.EventHandler<DocumentEventArgs> DocumentPropertiesChanged;
    public static event System.EventHandler<DocumentEventArgs> ActiveDocumentChanged;
    public static event System.EventHandler<DocumentEventArgs> NewDocument;
    public static event System.EventHandler<DocumentEventArgs> CloseDocument;
    /// <summary>Raised while a file is read, for the document data of a plug-in that no loaded plug-in reads.</summary>
    public static event System.EventHandler<UnknownPlugInDataEventArgs> UnknownPlugInData;
    internal void RaiseUnknownPlugInData(System.Guid plugInId) { UnknownPlugInData?.Invoke(this, new UnknownPlugInDataEventArgs(this, plugInId)); }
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

    // The static events leave headless documents out; the instance watchers (EventWatcher) may see them.
    internal void RaiseAdd(DocObjects.RhinoObject obj) { if (!IsHeadless) AddRhinoObject?.Invoke(this, new DocObjects.RhinoObjectEventArgs(obj)); EventWatcher.RaiseAdd(this, obj); }
    internal void RaiseDelete(DocObjects.RhinoObject obj) { if (!IsHeadless) DeleteRhinoObject?.Invoke(this, new DocObjects.RhinoObjectEventArgs(obj)); EventWatcher.RaiseDelete(this, obj); }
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
