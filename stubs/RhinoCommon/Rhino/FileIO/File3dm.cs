// Stand-in for the host's model-file (.3dm) reader and writer.
namespace Rhino.FileIO
{
  public class File3dm : System.IDisposable
  {
    public File3dm() { }
    public File3dmSettings Settings { get; } = new File3dmSettings();
    public File3dmLayerTable AllLayers { get; } = new File3dmLayerTable();
    public File3dmObjectTable Objects { get; } = new File3dmObjectTable();
    /// <summary>
    /// Neither Write nor Read carries this string table or the material, linetype, group, dimension
    /// style and hatch pattern tables below, while RhinoCommon keeps all of them in the file; of
    /// the tables below only the block definitions are written and read.
    /// </summary>
    public File3dmStringTable Strings { get; } = new File3dmStringTable();
    /// <summary>Writes the model as the file version (the stand-in has one format for all versions).</summary>
    public bool Write(string path, int version) { return Write(path, new File3dmWriteOptions { Version = version }); }
    /// <summary>Writes the model to the path in the stand-in's model-file format (see File3dmChunks); false when the file cannot be written.</summary>
    public bool Write(string path, File3dmWriteOptions options)
    {
      // The options are never looked at, so their version and other settings change nothing in the
      // output; RhinoCommon writes the file as the options ask.
      try { m_folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path)); using (var stream = System.IO.File.Create(path)) WriteTo(stream); return true; }
      catch (System.Exception e) when (e is System.IO.IOException || e is System.UnauthorizedAccessException || e is System.ArgumentException || e is System.NotSupportedException) { return false; }
    }

    public File3dmCommonComponentTable<DocObjects.Material> AllMaterials { get; } = new File3dmCommonComponentTable<DocObjects.Material>();
    public File3dmCommonComponentTable<DocObjects.Linetype> AllLinetypes { get; } = new File3dmCommonComponentTable<DocObjects.Linetype>();
    public File3dmCommonComponentTable<DocObjects.Group> AllGroups { get; } = new File3dmCommonComponentTable<DocObjects.Group>();
    public File3dmCommonComponentTable<DocObjects.DimensionStyle> AllDimStyles { get; } = new File3dmCommonComponentTable<DocObjects.DimensionStyle>();
    public File3dmCommonComponentTable<DocObjects.HatchPattern> AllHatchPatterns { get; } = new File3dmCommonComponentTable<DocObjects.HatchPattern>();
    public File3dmCommonComponentTable<Geometry.InstanceDefinitionGeometry> AllInstanceDefinitions { get; } = new File3dmCommonComponentTable<Geometry.InstanceDefinitionGeometry>();
    File3dmManifestTable m_manifest;
    public File3dmManifestTable Manifest => m_manifest ?? (m_manifest = new File3dmManifestTable(this));
    /// <summary>The render contents of the file (the stand-in's files keep none).</summary>
    public System.Collections.Generic.List<File3dmRenderContent> RenderMaterials { get; } = new System.Collections.Generic.List<File3dmRenderContent>();
    public System.Collections.Generic.List<File3dmRenderContent> RenderEnvironments { get; } = new System.Collections.Generic.List<File3dmRenderContent>();
    public System.Collections.Generic.List<File3dmRenderContent> RenderTextures { get; } = new System.Collections.Generic.List<File3dmRenderContent>();
    public System.Collections.Generic.List<File3dmEmbeddedFile> EmbeddedFiles { get; } = new System.Collections.Generic.List<File3dmEmbeddedFile>();
    /// <summary>The layouts (page views) of the file.</summary>
    public System.Collections.Generic.List<DocObjects.ViewInfo> AllPageViews { get; } = new System.Collections.Generic.List<DocObjects.ViewInfo>();
    /// <summary>The page width and height of each layout, by its viewport id.</summary>
    readonly System.Collections.Generic.Dictionary<System.Guid, System.Tuple<double, double>> m_page_sizes = new System.Collections.Generic.Dictionary<System.Guid, System.Tuple<double, double>>();
    internal void AddPageView(DocObjects.ViewInfo view, double width, double height) { AllPageViews.Add(view); m_page_sizes[view.Viewport.Id] = System.Tuple.Create(width, height); }
    /// <summary>The page size of the file's layout of the viewport id (A4 landscape when the file keeps none).</summary>
    internal System.Tuple<double, double> PageSize(System.Guid viewportId) { return m_page_sizes.TryGetValue(viewportId, out var size) ? size : System.Tuple.Create(297.0, 210.0); }
    public string ApplicationName { get; set; } = "Host";
    public string ApplicationUrl { get; set; } = string.Empty;
    public string ApplicationDetails { get; set; } = string.Empty;
    public string CreatedBy { get; set; } = System.Environment.UserName;
    public string LastEditedBy { get; set; } = System.Environment.UserName;
    public int Revision { get; set; } = 1;
    public System.DateTime Created { get; set; } = System.DateTime.Now;
    public System.DateTime LastEdited { get; set; } = System.DateTime.Now;
    public string NotesText { get; set; } = string.Empty;
    /// <summary>The model's earth anchor; null for a file that keeps none.</summary>
    public DocObjects.EarthAnchorPoint EarthAnchorPoint { get; set; }
    public int ArchiveVersion { get; private set; } = File3dmChunks.Version;

    [System.Flags]
    public enum TableTypeFilter : uint
    {
      /// <summary>
      /// Only some of RhinoCommon's table kinds are listed here.
      /// </summary>
      None = 0, Properties = 0x1, Settings = 0x2, Layer = 0x40, Material = 0x10, ObjectTable = 0x4000, UserTable = 0x10000
    }
    [System.Flags]
    public enum ObjectTypeFilter : uint { None = 0, Any = 0xFFFFFFFF }

    /// <summary>Reads a model file; null when the file is missing or no model file. The stand-in reads every table;
    /// an object filter of None leaves the objects out.</summary>
    public static File3dm Read(string path) { return Read(path, TableTypeFilter.None, ObjectTypeFilter.Any); }
    public static File3dm Read(string path, TableTypeFilter tableTypeFilterFilter, ObjectTypeFilter objectTypeFilter)
    {
      if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path)) return null;
      try
      {
        using (var stream = System.IO.File.OpenRead(path))
        {
          var file = new File3dm();
          return file.ReadFrom(stream, objectTypeFilter != ObjectTypeFilter.None) ? file : null;
        }
      }
      catch (System.IO.IOException) { return null; }
    }
    public static int ReadArchiveVersion(string path) { return Read(path, TableTypeFilter.Properties, ObjectTypeFilter.None)?.ArchiveVersion ?? 0; }
    public static string ReadNotes(string path) { return Read(path, TableTypeFilter.Properties, ObjectTypeFilter.None)?.NotesText; }
    public static bool ReadApplicationData(string path, out string applicationName, out string applicationUrl, out string applicationDetails)
    {
      var f = Read(path, TableTypeFilter.Properties, ObjectTypeFilter.None);
      applicationName = f?.ApplicationName; applicationUrl = f?.ApplicationUrl; applicationDetails = f?.ApplicationDetails;
      return f != null;
    }
    public static bool ReadRevisionHistory(string path, out string createdBy, out string lastEditedBy, out int revision, out System.DateTime createdOn, out System.DateTime lastEditedOn)
    {
      var f = Read(path, TableTypeFilter.Properties, ObjectTypeFilter.None);
      createdBy = f?.CreatedBy; lastEditedBy = f?.LastEditedBy; revision = f?.Revision ?? 0;
      createdOn = f?.Created ?? System.DateTime.MinValue; lastEditedOn = f?.LastEdited ?? System.DateTime.MinValue;
      return f != null;
    }
    /// <summary>The earth anchor of a model file; null when it is no model file or keeps none.</summary>
    public static DocObjects.EarthAnchorPoint ReadEarthAnchorPoint(string path) { return Read(path, TableTypeFilter.Settings, ObjectTypeFilter.None)?.EarthAnchorPoint; }
    /// <summary>The layouts (page views) of a model file; null when it is no model file.</summary>
    public static DocObjects.ViewInfo[] ReadPageViews(string path) { return Read(path, TableTypeFilter.Settings, ObjectTypeFilter.None)?.AllPageViews.ToArray(); }

    /// <summary>The document as a model file: its layers, objects, layouts, strings, units and the loaded plug-ins.</summary>
    internal static File3dm FromDocument(RhinoDoc doc)
    {
      var file = new File3dm();
      file.Settings.ModelUnitSystem = doc.ModelUnitSystem;
      file.Settings.ModelAbsoluteTolerance = doc.ModelAbsoluteTolerance;
      file.Settings.ModelAngleToleranceRadians = doc.ModelAngleToleranceRadians;
      file.EarthAnchorPoint = doc.EarthAnchorPoint;
      foreach (var plugin in PlugIns.PlugIn.Loaded) file.Settings.m_plugins.Add(new File3dmPlugInDetails(plugin.Id, plugin.Name));
      foreach (var layer in doc.Layers)
        if (!layer.IsDeleted) file.AllLayers.Add(new DocObjects.Layer { Id = layer.Id, Name = layer.Name, ParentLayerId = layer.ParentLayerId, Color = layer.Color, IsVisible = layer.IsVisible, IsLocked = layer.IsLocked });
      foreach (var idef in doc.InstanceDefinitions)
        if (idef != null && !idef.IsDeleted)
          file.AllInstanceDefinitions.Add(new Geometry.InstanceDefinitionGeometry
          {
            Index = idef.Index, Id = idef.Id, Name = idef.Name, SourceArchive = idef.SourceArchive, UpdateType = idef.UpdateType,
            LayerStyle = idef.LayerStyle, SkipNestedLinkedDefinitions = idef.SkipNestedLinkedDefinitions, UnitSystem = idef.UnitSystem
          });
      foreach (var obj in doc.Objects)
        if (obj.Geometry != null && !obj.IsDeleted)
        {
          // the file numbers its layers without the deleted ones: the object's layer by its file index
          var attributes = obj.Attributes?.Duplicate();
          if (attributes != null) attributes.LayerIndex = file.AllLayers.FindId(doc.Layers.FindIndex(attributes.LayerIndex)?.Id ?? System.Guid.Empty)?.Index ?? 0;
          file.Objects.Add(obj.Id, obj.Geometry, attributes);
        }
      foreach (var page in doc.Views.GetPageViews())
        file.AddPageView(new DocObjects.ViewInfo(page.MainViewport) { Name = page.PageName }, page.PageWidth, page.PageHeight);
      foreach (var layout in doc.HeadlessLayouts) file.AddPageView(layout.Item1, layout.Item2, layout.Item3);
      return file;
    }

    string m_folder; // the folder of the file being written, for the relative paths of linked sources

    /// <summary>The path of the file relative to the folder of the model file being written (the full path when there is none).</summary>
    string RelativeToFile(string path)
    {
      if (string.IsNullOrEmpty(path) || string.IsNullOrEmpty(m_folder)) return path ?? "";
      var from = new System.Uri(m_folder.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar);
      return System.Uri.UnescapeDataString(from.MakeRelativeUri(new System.Uri(System.IO.Path.GetFullPath(path))).ToString()).Replace('/', System.IO.Path.DirectorySeparatorChar);
    }

    void WriteTo(System.IO.Stream stream)
    {
      using (var w = new System.IO.BinaryWriter(stream, System.Text.Encoding.UTF8, true))
      {
        File3dmChunks.WriteStart(w, ApplicationName + " " + RhinoApp.Version);
        File3dmChunks.WriteTable(w, File3dmTypeCodes.TCODE_PROPERTIES_TABLE, t =>
        {
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_PROPERTIES_REVISIONHISTORY, c => { c.Write(CreatedBy ?? ""); c.Write(LastEditedBy ?? ""); c.Write(Revision); c.Write(Created.ToBinary()); c.Write(LastEdited.ToBinary()); });
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_PROPERTIES_NOTES, c => c.Write(NotesText ?? ""));
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_PROPERTIES_APPLICATION, c => { c.Write(ApplicationName ?? ""); c.Write(ApplicationUrl ?? ""); c.Write(ApplicationDetails ?? ""); });
        });
        File3dmChunks.WriteTable(w, File3dmTypeCodes.TCODE_SETTINGS_TABLE, t =>
        {
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_SETTINGS_PLUGINLIST, c =>
          {
            c.Write(Settings.m_plugins.Count);
            foreach (var p in Settings.m_plugins) { c.Write(p.Id.ToByteArray()); c.Write(p.Name ?? ""); }
          });
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_SETTINGS_UNITSANDTOLS, c => { c.Write((int)Settings.ModelUnitSystem); c.Write(Settings.ModelAbsoluteTolerance); c.Write(Settings.ModelAngleToleranceRadians); });
          var ea = EarthAnchorPoint;
          if (ea != null)
            File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_SETTINGS_EARTHANCHORPOINT, c =>
            {
              c.Write(ea.EarthBasepointLatitude); c.Write(ea.EarthBasepointLongitude); c.Write(ea.EarthBasepointElevation); c.Write((int)ea.EarthBasepointElevationZero);
              foreach (var v in new[] { new Geometry.Vector3d(ea.ModelBasePoint), ea.ModelNorth, ea.ModelEast }) { c.Write(v.X); c.Write(v.Y); c.Write(v.Z); }
              c.Write(ea.Name ?? ""); c.Write(ea.Description ?? "");
            });
          File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_SETTINGS_VIEW_LIST, c =>
          {
            foreach (var view in AllPageViews)
              File3dmChunks.WriteChunk(c, File3dmTypeCodes.TCODE_VIEW_RECORD, v =>
              {
                var size = PageSize(view.Viewport.Id);
                v.Write(view.Viewport.Id.ToByteArray()); v.Write(view.Name ?? ""); v.Write(size.Item1); v.Write(size.Item2);
              });
          });
        });
        File3dmChunks.WriteTable(w, File3dmTypeCodes.TCODE_LAYER_TABLE, t =>
        {
          foreach (var layer in AllLayers)
            File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_LAYER_RECORD, c =>
            {
              // Only these layer fields are stored; RhinoCommon also keeps the layer's other
              // properties, such as its linetype and material.
              c.Write(layer.Index); c.Write(layer.Id.ToByteArray()); c.Write(layer.ParentLayerId.ToByteArray()); c.Write(layer.Name ?? "");
              c.Write(layer.Color.ToArgb()); c.Write(layer.IsVisible); c.Write(layer.IsLocked);
            });
        });
        // The block definition table is written only when the model has definitions.
        if (AllInstanceDefinitions.Count > 0)
          File3dmChunks.WriteTable(w, File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE, t =>
          {
            foreach (var idef in AllInstanceDefinitions)
              File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD, c =>
              {
                c.Write(idef.Index); c.Write(idef.Id.ToByteArray()); c.Write(idef.Name ?? ""); c.Write((int)idef.UpdateType);
                c.Write(idef.SourceArchive ?? ""); c.Write(RelativeToFile(idef.SourceArchive)); c.Write((int)idef.LayerStyle);
                c.Write(idef.SkipNestedLinkedDefinitions); c.Write((int)idef.UnitSystem);
              });
          });
        var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
        File3dmChunks.WriteTable(w, File3dmTypeCodes.TCODE_OBJECT_TABLE, t =>
        {
          foreach (var obj in Objects)
            File3dmChunks.WriteChunk(t, File3dmTypeCodes.TCODE_OBJECT_RECORD, r =>
            {
              // The class names the file keeps: nurbs curves under their older name, other geometry as ON_ and the class.
              var className = obj.Geometry is Geometry.NurbsCurve ? "TL_NurbsCurve" : "ON_" + obj.Geometry.GetType().Name;
              File3dmChunks.WriteChunk(r, File3dmTypeCodes.TCODE_OBJECT_RECORD_TYPE, c => c.Write((uint)obj.Geometry.ObjectType));
              File3dmChunks.WriteChunk(r, File3dmTypeCodes.TCODE_OPENNURBS_CLASS, k =>
              {
                File3dmChunks.WriteChunk(k, File3dmTypeCodes.TCODE_OPENNURBS_CLASS_UUID, c => { c.Write(File3dmChunks.ClassId(className).ToByteArray()); c.Write(className); });
                // The geometry is stored with .NET's BinaryFormatter rather than the openNURBS
                // encoding RhinoCommon writes; ReadFrom reverses it with the same formatter.
                File3dmChunks.WriteChunk(k, File3dmTypeCodes.TCODE_OPENNURBS_CLASS_DATA, c => { c.Flush(); formatter.Serialize(c.BaseStream, obj.Geometry); });
                File3dmChunks.WriteChunk(k, File3dmTypeCodes.TCODE_OPENNURBS_CLASS_END, null);
              });
              var a = obj.Attributes;
              File3dmChunks.WriteChunk(r, File3dmTypeCodes.TCODE_OBJECT_RECORD_ATTRIBUTES, c =>
              {
                // Only the id, layer index, mode and name are stored; RhinoCommon writes the whole
                // attribute record, colors, groups and user data included.
                c.Write(obj.Id.ToByteArray()); c.Write(a?.LayerIndex ?? 0); c.Write((int)(a?.Mode ?? DocObjects.ObjectMode.Normal)); c.Write(a?.Name ?? "");
              });
              File3dmChunks.WriteChunk(r, File3dmTypeCodes.TCODE_OBJECT_RECORD_END, null);
            });
        });
        File3dmChunks.WriteChunk(w, File3dmTypeCodes.TCODE_ENDOFFILE, c => c.Write(stream.Position + File3dmChunks.HeaderSize + 8));
      }
    }

    bool ReadFrom(System.IO.Stream stream, bool readObjects)
    {
      var r = new System.IO.BinaryReader(stream, System.Text.Encoding.UTF8);
      if (!File3dmChunks.ReadStart(r, out int version, out _)) return false;
      ArchiveVersion = version;
      var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
      while (File3dmChunks.ReadHeader(r, out uint tcode, out long length))
      {
        long end = stream.Position + length;
        if (tcode == File3dmTypeCodes.TCODE_ENDOFFILE) return true;
        if (tcode == File3dmTypeCodes.TCODE_OBJECT_TABLE && !readObjects) { stream.Position = end; continue; }
        if (File3dmChunks.IsContainer(tcode))
        {
          // A table: read its records (and, for settings, the view list's records).
          while (stream.Position < end && File3dmChunks.ReadHeader(r, out uint rcode, out long rlength))
          {
            long rend = stream.Position + rlength;
            switch (rcode)
            {
              case File3dmTypeCodes.TCODE_PROPERTIES_REVISIONHISTORY:
                CreatedBy = r.ReadString(); LastEditedBy = r.ReadString(); Revision = r.ReadInt32();
                Created = System.DateTime.FromBinary(r.ReadInt64()); LastEdited = System.DateTime.FromBinary(r.ReadInt64());
                break;
              case File3dmTypeCodes.TCODE_PROPERTIES_NOTES: NotesText = r.ReadString(); break;
              case File3dmTypeCodes.TCODE_PROPERTIES_APPLICATION: ApplicationName = r.ReadString(); ApplicationUrl = r.ReadString(); ApplicationDetails = r.ReadString(); break;
              case File3dmTypeCodes.TCODE_SETTINGS_PLUGINLIST:
                for (int i = 0, n = r.ReadInt32(); i < n; i++) Settings.m_plugins.Add(new File3dmPlugInDetails(new System.Guid(r.ReadBytes(16)), r.ReadString()));
                break;
              case File3dmTypeCodes.TCODE_SETTINGS_UNITSANDTOLS:
                Settings.ModelUnitSystem = (UnitSystem)r.ReadInt32(); Settings.ModelAbsoluteTolerance = r.ReadDouble(); Settings.ModelAngleToleranceRadians = r.ReadDouble();
                break;
              case File3dmTypeCodes.TCODE_SETTINGS_EARTHANCHORPOINT:
                EarthAnchorPoint = new DocObjects.EarthAnchorPoint
                {
                  EarthBasepointLatitude = r.ReadDouble(), EarthBasepointLongitude = r.ReadDouble(), EarthBasepointElevation = r.ReadDouble(), EarthBasepointElevationZero = (DocObjects.BasepointZero)r.ReadInt32(),
                  ModelBasePoint = new Geometry.Point3d(r.ReadDouble(), r.ReadDouble(), r.ReadDouble()), ModelNorth = new Geometry.Vector3d(r.ReadDouble(), r.ReadDouble(), r.ReadDouble()),
                  ModelEast = new Geometry.Vector3d(r.ReadDouble(), r.ReadDouble(), r.ReadDouble()), Name = r.ReadString(), Description = r.ReadString()
                };
                break;
              case File3dmTypeCodes.TCODE_SETTINGS_VIEW_LIST:
                while (stream.Position < rend && File3dmChunks.ReadHeader(r, out uint vcode, out long vlength))
                {
                  long vend = stream.Position + vlength;
                  if (vcode == File3dmTypeCodes.TCODE_VIEW_RECORD)
                  {
                    var view = new DocObjects.ViewInfo();
                    view.Viewport.Id = new System.Guid(r.ReadBytes(16));
                    view.Name = r.ReadString();
                    AddPageView(view, r.ReadDouble(), r.ReadDouble());
                  }
                  stream.Position = vend;
                }
                break;
              case File3dmTypeCodes.TCODE_LAYER_RECORD:
                {
                  r.ReadInt32();
                  var layer = new DocObjects.Layer { Id = new System.Guid(r.ReadBytes(16)), ParentLayerId = new System.Guid(r.ReadBytes(16)), Name = r.ReadString() };
                  layer.Color = System.Drawing.Color.FromArgb(r.ReadInt32()); layer.IsVisible = r.ReadBoolean(); layer.IsLocked = r.ReadBoolean();
                  AllLayers.Add(layer);
                }
                break;
              case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD:
                AllInstanceDefinitions.Add(new Geometry.InstanceDefinitionGeometry
                {
                  Index = r.ReadInt32(), Id = new System.Guid(r.ReadBytes(16)), Name = r.ReadString(), UpdateType = (DocObjects.InstanceDefinitionUpdateType)r.ReadInt32(),
                  SourceArchive = r.ReadString(), SourceArchiveRelativePath = r.ReadString(), LayerStyle = (DocObjects.InstanceDefinitionLayerStyle)r.ReadInt32(),
                  SkipNestedLinkedDefinitions = r.ReadBoolean(), UnitSystem = (UnitSystem)r.ReadInt32()
                });
                break;
              case File3dmTypeCodes.TCODE_OBJECT_RECORD:
                {
                  Geometry.GeometryBase geometry = null;
                  DocObjects.ObjectAttributes attributes = null;
                  var id = System.Guid.Empty;
                  while (stream.Position < rend && File3dmChunks.ReadHeader(r, out uint ocode, out long olength))
                  {
                    long oend = stream.Position + olength;
                    if (ocode == File3dmTypeCodes.TCODE_OPENNURBS_CLASS)
                    {
                      while (stream.Position < oend && File3dmChunks.ReadHeader(r, out uint kcode, out long klength))
                      {
                        long kend = stream.Position + klength;
                        if (kcode == File3dmTypeCodes.TCODE_OPENNURBS_CLASS_DATA)
                          geometry = formatter.Deserialize(new System.IO.MemoryStream(r.ReadBytes((int)klength))) as Geometry.GeometryBase;
                        stream.Position = kend;
                      }
                    }
                    else if (ocode == File3dmTypeCodes.TCODE_OBJECT_RECORD_ATTRIBUTES)
                    {
                      id = new System.Guid(r.ReadBytes(16));
                      attributes = new DocObjects.ObjectAttributes { ObjectId = id, LayerIndex = r.ReadInt32(), Mode = (DocObjects.ObjectMode)r.ReadInt32() };
                      attributes.Name = r.ReadString();
                    }
                    stream.Position = oend;
                  }
                  if (geometry != null) Objects.Add(id, geometry, attributes);
                }
                break;
            }
            stream.Position = rend;
          }
        }
        stream.Position = end;
      }
      return false;
    }
    /// <summary>
    /// Does nothing here; RhinoCommon's Dispose releases the native model the object wraps.
    /// </summary>
    public void Dispose() { }
    /// <summary>The annotation styles of a model file, or null when the file cannot be read: the stand-in has no reader for the model-file format, so every file counts as unreadable.</summary>
    public static DocObjects.DimensionStyle[] ReadDimensionStyles(string path) { return null; }
  }
}
