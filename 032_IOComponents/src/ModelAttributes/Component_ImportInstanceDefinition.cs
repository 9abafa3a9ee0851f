/*
 * Two Grasshopper components move block definitions between files and the model. The import
 * component reads a file into a headless Rhino document and outputs a block definition built from
 * that document's model-space objects. It caches those documents across solutions:
 * BeforeSolveInstance starts an empty current map, TryGetDocument moves reused documents from the
 * previous cache into it, and AfterSolveInstance disposes whatever was not reused and promotes the
 * current map to be the cache. The export component bakes a block definition's objects into a new
 * headless document and saves it as a .3dm file. Each component uses a button on its attributes as
 * the trigger when its trigger input is not present.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
  public class Component_ImportInstanceDefinition : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{c4e64c79-9e77-410c-96f5-877928c65850}");
    protected override Bitmap Icon => UIUtility.LoadSVG("ImportInstanceDefinition");

    /// <summary>
    /// Label and pattern alternate, separated by '|', with the catch-all "All files" entry first.
    /// </summary>
    private const string FileFilter =
      "All files|*.*|3dm files (*.3dm)|*.3dm|3D Studio files (*.3ds)|*.3ds|3mf files (*.3mf)|*.3mf|amf files (*.amf)|*.amf|AutoCAD drawing files (*.dwg)|*.dwg|AutoCAD exchange files (*.dxf)|*.dxf|e57 files (*.e57)|*.e57|GTS files (*.gts)|*.gts|IGES files (*.igs)|*.igs|Open Inventor files (*.iv)|*.iv|MotionBuilder files (*.fbx)|*.fbx|Lightwave files (*.lwo)|*.lwo|Recon M files (*.m)|*.m|obj files (*.obj)|*.obj|off files (*.off)|*.off|pdf files (*.pdf)|*.pdf|pts files (*.pts)|*.pts|Polygon files (*.ply)|*.ply|Raw triangles (*.raw)|*.raw|NextEngine Scan (*.scn)|*.scn|SketchUp files (*.skp)|*.skp|slc files (*.slc)|*.slc|SolidWorks (*.sldprt)|*.sldprt|SolidWorks (*.sldasm)|*.sldasm|STEP files (*.stp)|*.stp|stl files (*.stl)|*.stl|svg files (*.svg)|*.svg|vda files (*.vda)|*.vda|vrml files (*.vrml)|*.vrml|wamit files (*.gdf)|*.gdf|DirectX files (*.x)|*.x|ZCorp files (*.zpr)|*.zpr";

    /// <summary>
    /// SolveInstance reads these by an incrementing index, so the order of its TryGetData calls
    /// must match this array's order. The Update Type description prints each enum member's numeric
    /// value through the :D format.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {

      new ParamDefinition(
        new Param_FilePath { Name = "File Path", NickName = "F", Description = "Location of the file to use for the block definition.", FileFilter = FileFilter }),

      new ParamDefinition(
        (new Param_Integer { Name = "Update Type", NickName = "T", Description = $"Block Definition Update Type: \r\n{InstanceDefinitionUpdateType.Embedded:D}) Embedded\r\n" + $"{InstanceDefinitionUpdateType.LinkedAndEmbedded:D}) Linked and Embedded\r\n" + $"{InstanceDefinitionUpdateType.Linked:D}) Linked" }).SetDefaultValue(InstanceDefinitionUpdateType.Embedded), ParamRelevance.Primary),

      new ParamDefinition(
        new Param_String { Name = "Name", NickName = "N", Description = "The name of the block definition.", Optional = true }, ParamRelevance.Primary),

      new ParamDefinition(
        new Param_String { Name = "Description", NickName = "D", Description = "The description of the block definition.", Optional = true }, ParamRelevance.Tertiary),

      new ParamDefinition(
        new Param_String { Name = "URL", NickName = "U", Description = "The URL or hyperlink of the definition.", Optional = true }, ParamRelevance.Tertiary),

      new ParamDefinition(
        new Param_String { Name = "URL Description", NickName = "Ud", Description = "The description of the URL or hyperlink of the definition.", Optional = true }, ParamRelevance.Tertiary),

      new ParamDefinition(
        (new Param_Boolean { Name = "Import", NickName = "I", Description = "Import" }).SetDefaultValue(false), ParamRelevance.Secondary),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(
        new Param_ModelInstanceDefinition { Name = "Block Definition", NickName = "Bd", Description = "Block Definition" }, ParamRelevance.Primary),
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Pairs an opened document with the file's last write time as it was when opened, so a later
    /// solution can tell whether the file changed on disk.
    /// </summary>
    private struct FileReference
    {
      public Rhino.RhinoDoc Document;
      public DateTime LastWriteTime;
    }

    /// <summary>
    /// Keyed by lowercased path. Holds the documents left from the previous solution; any that the
    /// current solution does not reuse are disposed in AfterSolveInstance.
    /// </summary>
    private Dictionary<string, FileReference> _cachedDocs = new Dictionary<string, FileReference>();
    /// <summary>
    /// Documents used by the solution in progress; it becomes the cache once the solution ends.
    /// </summary>
    private Dictionary<string, FileReference> _currentDocs = new Dictionary<string, FileReference>();

    public Component_ImportInstanceDefinition() : base("Import Model Block Definition", "Import Definition",
      "Import a file and create a new block definition.", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
    {
    }

    /// <summary>
    /// Disposes every cached document and empties the map. It runs after each solution and when the
    /// component is removed from the canvas.
    /// </summary>
    private void PurgeCachedDocs()
    {
      foreach (var file in _cachedDocs.Values)
      {
        file.Document.Dispose();
      }

      _cachedDocs.Clear();
    }

    protected override void BeforeSolveInstance()
    {
      // AfterSolveInstance leaves this null, so a new map must exist before any TryGetDocument
      // call.
      _currentDocs = new Dictionary<string, FileReference>();
      base.BeforeSolveInstance();
    }

    protected override void AfterSolveInstance()
    {
      base.AfterSolveInstance();
      // The purge must come before the swap. Reused documents were already removed from the cache,
      // so only documents left unused are disposed here.
      PurgeCachedDocs();

      _cachedDocs = _currentDocs;
      _currentDocs = null;
    }

    /// <summary>
    /// Looks in three places in order: documents already used in this solution, then documents
    /// cached from the last solution, then a fresh read. A fresh read happens only when import is
    /// true. For example, two inputs naming the same path in one solution share a single document
    /// through the first lookup.
    /// </summary>
    private bool TryGetDocument(string uri, bool import, out Rhino.RhinoDoc document)
    {
      // Lowercasing makes paths that differ only in case share one cache key.
      uri = uri.ToLowerInvariant();
      if (!File.Exists(uri))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File: {Path.GetFileName(uri)} does not exist");
        document = null;
        return false;
      }

      if (_currentDocs.TryGetValue(uri, out var file))
      {
        document = file.Document;
        return true;
      }

      if (_cachedDocs.TryGetValue(uri, out file))
      {
        // The entry leaves the cache on every path through this branch, so the purge cannot
        // dispose a document that moves to the current map. A stale document is disposed here
        // instead.
        _cachedDocs.Remove(uri);

        // An unchanged timestamp means the cached document still matches the file, so it is reused
        // without reading the file again.
        if (File.GetLastWriteTime(uri) == file.LastWriteTime)
        {
          _currentDocs.Add(uri, file);
          document = file.Document;
          return true;
        }

        // When the file has changed but no import was requested, the old document stays in use
        // with a warning rather than being reloaded.
        if (!import)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"File '{uri}' has changed since last time it was imported.");
          _currentDocs.Add(uri, file);
          document = file.Document;
          return true;
        }

        file.Document.Dispose();
      }
      else if (!import)
      {
        // The file has never been opened and no import was requested, so this path ends by
        // returning false.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Blank,
          $"File '{uri}' is still not imported." + Environment.NewLine +
          $"Use the 'Import' button to effectively import a file");
      }

      if (import)
      {
        try
        {
          // The timestamp is taken before reading, and later solutions compare against this value.
          file = new FileReference {LastWriteTime = File.GetLastWriteTime(uri)};
          if (uri.EndsWith(".3dm", StringComparison.OrdinalIgnoreCase))
          {
            // A .3dm file opens as a document directly. Any other format is imported into an empty
            // headless document.
            file.Document = Rhino.RhinoDoc.OpenHeadless(uri);
          }
          else
          {
            file.Document = Rhino.RhinoDoc.CreateHeadless((string) null);
            var doc = Instances.ActiveRhinoDoc;
            // Imported geometry takes the active model's tolerances and units. The Equals check
            // skips copying when the active document is the new headless one.
            if (doc != null && !doc.Equals(file.Document))
            {
              file.Document.ModelAbsoluteTolerance = doc.ModelAbsoluteTolerance;
              file.Document.ModelAngleToleranceRadians = doc.ModelAngleToleranceRadians;
              file.Document.ModelUnitSystem = doc.ModelUnitSystem;
            }

            if (!file.Document.Import(uri))
            {
              // A failed import disposes the new document and clears it, which leads to the "could
              // not be read" error below.
              file.Document.Dispose();
              file.Document = null;
            }
          }

          if (file.Document != null)
          {
            // The document is marked unmodified right after loading.
            file.Document.Modified = false;
            // The uri was already lowercased, so this yields the same key used in the lookups
            // above.
            _currentDocs.Add(uri.ToLowerInvariant(), file);
            document = file.Document;
            return true;
          }
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File could not be read");
        }
        catch (Exception e)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Error during file reading: {e.Message}");
        }
      }

      document = null;
      return false;
    }

    public override void RemovedFromDocument(GH_Document document)
    {
      base.RemovedFromDocument(document);
      PurgeCachedDocs();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int inputIndex = 0;

      // Only the path is required; every other input may be missing and is then null.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string path)) { return; }
      TryGetData(DA, inputs[inputIndex++].Param.Name, out InstanceDefinitionUpdateType? type);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out string name);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out string description);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out string url);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out string urlDescription);
      TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? import);

      if (string.IsNullOrEmpty(path)) { return; }

      // The integer input accepts any number, so a value with no matching enum member is rejected
      // here.
      if (type.HasValue && !Enum.IsDefined(typeof(InstanceDefinitionUpdateType), type))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{type}' is not a valid block definition update type value");
        return;
      }

      // A missing Name falls back to the file name without its extension, so "C:\models\chair.3dm"
      // gives "chair".
      var attributes = new GH_ModelInstanceDefinition.Attributes
      {
        Name = name ?? Path.GetFileNameWithoutExtension(path),
        Notes = description,
        Url = url,
        UrlDescription =  urlDescription,
        UpdateType =  type,
        FilePath = path,
      };

      if (attributes.Name is null || !ModelComponent.IsValidComponentName(attributes.Name))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{attributes.Name}' is not a valid block definition name.");
        return;
      }

      // A value on the Import input wins. When that input is absent, the button's Pressed state is
      // used. With import false, a document already cached for this path is still returned.
      if ((import = import ?? (Attributes as CustomAttributes).Pressed).HasValue && TryGetDocument(path, import.Value, out var doc))
      {
        // Takes hidden and locked objects too, but keeps only those in model space, so layout
        // objects are left out. The document's notes then replace the Description input.
        attributes.Objects = doc.Objects.GetObjectList
        (
          new ObjectEnumeratorSettings { HiddenObjects = true, LockedObjects = true }
        ).Where(x => x.Attributes.Space is ActiveSpace.ModelSpace)
        .Select(x => new GH_ModelObject(x))
        .ToArray();

        attributes.Notes = doc.Notes;
      }

      // Without a document the block is still output, but it has no objects and carries a warning.
      if (attributes.Objects == null)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Block '{attributes.Name}' is not loaded");
      }

      int outputIndex = 0;
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => attributes.ToGoo());
    }

    public override void CreateAttributes()
    {
      m_attributes = new CustomAttributes(this);
    }

    private class CustomAttributes : ExpireButtonAttributes
    {
      public CustomAttributes(ZuiComponent owner) : base(owner) { }

      protected override string DisplayText => "Import";
      /// <summary>
      /// The button shows only while the "Import" input has been removed from the component.
      /// </summary>
      protected override bool Visible => Owner.Params.IndexOfInputParam("Import") < 0;
    }
  }
  /// <summary>
  /// Writes a block definition's objects to a .3dm file only on request, and reports whether a file
  /// exists at the target path.
  /// </summary>
  public class Component_ExportInstanceDefinition : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{72030d3d-12fc-4f1f-8565-c924781eef67}");
    protected override Bitmap Icon => UIUtility.LoadSVG("ExportInstanceDefinition");

    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(
        new Param_ModelInstanceDefinition { Name = "Block Definition", NickName = "Bd", Description = "Block Definition"}),

      new ParamDefinition(
        new Param_FilePath { Name = "File Path", NickName = "F", Description = "Location to save the block definition as a Rhino (*.3dm) file.", FileFilter = "3dm files (*.3dm)|*.3dm" }),

      new ParamDefinition(
        (new Param_Boolean { Name = "Overwrite", NickName = "O", Description = "Overwrite Existing File" }).SetDefaultValue(false), ParamRelevance.Primary),

      new ParamDefinition(
        (new Param_Boolean { Name = "Export", NickName = "E", Description = "Export" }).SetDefaultValue(false), ParamRelevance.Secondary),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(
        new Param_ModelInstanceDefinition { Name = "Block Definition", NickName = "Bd", Description = "Block Definition" }),

      new ParamDefinition(
        new Param_String { Name = "File Path", NickName = "F", Description = "Target File Path" }, ParamRelevance.Primary),

      new ParamDefinition(
        new Param_Boolean { Name = "Exported", NickName = "E", Description = "Exported" }, ParamRelevance.Primary),
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    public Component_ExportInstanceDefinition() : base("Export Model Block Definition", "Export Definition",
      "Export a block definition as a Rhino (*.3dm) file.", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
    {
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int inputIndex = 0;

      // All four inputs must yield a value or the solution ends. Overwrite and Export have
      // defaults of false.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelInstanceDefinition block)) { return; }
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string path)) { return; }
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? overwrite)) { return; }
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? export)) { return; }

      if (string.IsNullOrWhiteSpace(path))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not a valid file path.");
        return;
      }

      // The comparison is exact and case-sensitive, so only a lowercase ".3dm" extension passes.
      if (Path.GetExtension(path) != ".3dm")
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not the correct format.");
        return;
      }

      string exported = null;
      // The Export input decides when present; otherwise the button's Pressed state is used.
      if ((export = export ?? (Attributes as CustomAttributes).Pressed) == true)
      {
        var file = new FileInfo(path);
        // An existing file without Overwrite set only warns. Nothing is written and exported stays
        // null.
        if (overwrite != true && file.Exists)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{path}' already exists");
        }
        else if (file.Exists && file.IsReadOnly)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File {path} is marked a read-only.");
        }
        else using (var document = Rhino.RhinoDoc.CreateHeadless((string)null))
        {
          document.Notes = block.Notes;

          foreach (IGH_BakeAwareData geometry in block.Objects)
          {
            // A failed bake only warns, and the save still goes ahead with the objects that did
            // bake.
            if (!geometry.BakeGeometry(document, null, out Guid id))
            {
              AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Failed to bake '{geometry}'.");
            }
          }

          if (!document.SaveAs(path))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' could not be saved.");
          }
          else
          {
            exported = path;
          }
        }
      }
      else if (File.Exists(path))
      {
        exported = path;
      }

      int outputIndex = 0;
      // The block and the path go out only when a file exists at the target. Exported is true only
      // when the file was written in this solution.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported != null ? block : null);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => exported != null && export == true);
    }

    public override void CreateAttributes()
    {
      m_attributes = new CustomAttributes(this);
    }

    private class CustomAttributes : ExpireButtonAttributes
    {
      public CustomAttributes(ZuiComponent owner) : base(owner) { }

      protected override string DisplayText => "Export";
      /// <summary>
      /// The button shows only while the "Export" input has been removed from the component.
      /// </summary>
      protected override bool Visible => Owner.Params.IndexOfInputParam("Export") < 0;
    }
  }
}
