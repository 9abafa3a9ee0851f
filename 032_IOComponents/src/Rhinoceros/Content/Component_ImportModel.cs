/*
 * Reads a model file from disk, keeps the parsed result between solutions, and outputs the file's
 * content tables filtered by name patterns, plus a transform from the file's base point and units
 * to the active document. SolveInstance reads the inputs, makes the path absolute, and works out
 * the import request from the Import input or the on-canvas button. It then asks TryGetDocument,
 * which looks first in this solution's dictionary and then in the previous solution's cache.
 * BeforeSolveInstance and AfterSolveInstance rotate those two dictionaries, so only files used in
 * the last solution stay cached.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Content;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Utility = Grasshopper.Utility;

namespace IOComponents.Rhinoceros.Content
{
  public class Component_ImportModel : ZuiComponent
  {
    #region Constants

    /// <summary>
    /// Pairs of description and pattern separated by '|', with "All files" as the first entry; the
    /// file path input uses it for its browse dialog.
    /// </summary>
    const string FileFilter = "All files|*.*|" +
    "3dm files (*.3dm)|*.3dm|" +
    "3D Studio files (*.3ds)|*.3ds|" +
    "3mf files (*.3mf)|*.3mf|" +
    "amf files (*.amf)|*.amf|" +
    "AutoCAD drawing files (*.dwg)|*.dwg|" +
    "AutoCAD exchange files (*.dxf)|*.dxf|" +
    "e57 files (*.e57)|*.e57|" +
    "GTS files (*.gts)|*.gts|" +
    "IGES files (*.igs)|*.igs|" +
    "Open Inventor files (*.iv)|*.iv|" +
    "MotionBuilder files (*.fbx)|*.fbx|" +
    "Lightwave files (*.lwo)|*.lwo|" +
    "Recon M files (*.m)|*.m|" +
    "obj files (*.obj)|*.obj|" +
    "off files (*.off)|*.off|" +
    "pdf files (*.pdf)|*.pdf|" +
    "pts files (*.pts)|*.pts|" +
    "Polygon files (*.ply)|*.ply|" +
    "Raw triangles (*.raw)|*.raw|" +
    "NextEngine Scan (*.scn)|*.scn|" +
    "SketchUp files (*.skp)|*.skp|" +
    "slc files (*.slc)|*.slc|" +
    "SolidWorks (*.sldprt)|*.sldprt|" +
    "SolidWorks (*.sldasm)|*.sldasm|" +
    "STEP files (*.stp)|*.stp|" +
    "stl files (*.stl)|*.stl|" +
    "svg files (*.svg)|*.svg|" +
    "vda files (*.vda)|*.vda|" +
    "vrml files (*.vrml)|*.vrml|" +
    "wamit files (*.gdf)|*.gdf|" +
    "DirectX files (*.x)|*.x|" +
    "ZCorp files (*.zpr)|*.zpr";

    /// <summary>
    /// SolveInstance reads these by position with i++, so this order must match the order of its
    /// TryGetData calls. Each name filter defaults to "*", and a null filter lets every entry
    /// through.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_FilePath
      {
        Name = "File Path",
        NickName = "F",
        Description = "Location of file.",
        FileFilter = FileFilter
      }),
      new ParamDefinition(
        new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "Object name filter. A wildcard (*) will return all available objects.",
          Access = GH_ParamAccess.item,
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Layer",
          NickName = "L",
          Description = "Layer name filter. A wildcard (*) will return all available layers.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Linetype",
          NickName = "Lt",
          Description = "Linetype name filter. A wildcard (*) will return all available linetypes.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Hatch Pattern",
          NickName = "H",
          Description = "Hatch pattern name filter. A wildcard (*) will return all available hatch patterns.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Annotation Styles",
          NickName = "As",
          Description = "Annotation styles name filter. A wildcard (*) will return all available annotation styles.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Materials",
          NickName = "M",
          Description = "Material name filter. A wildcard (*) will return all available materials.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_String
        {
          Name = "Block Definitions",
          NickName = "Bd",
          Description = "Block definitions name filter. A wildcard (*) will return all available block definitions.",
          Access = GH_ParamAccess.item
        }.SetDefaultValue("*"
        ), ParamRelevance.Occasional),
      new ParamDefinition(
        new Param_Boolean
        {
          Name = "Import",
          NickName = "I",
          Description = "Import"
        }.SetDefaultValue(false
        ), ParamRelevance.Secondary),
    };

    /// <summary>
    /// SolveInstance writes these by position with o++, so reordering here without changing the
    /// TrySetData calls would send tables to the wrong outputs.
    /// </summary>
    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_Transform
      {
        Name = "Model Transform",
        NickName = "T",
        Description = "Model to world transform"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelObject
      {
        Name = "Objects",
        NickName = "O",
        Description = "Imported objects",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLayer
      {
        Name = "Layers",
        NickName = "L",
        Description = "Imported layers",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelLinetype
      {
        Name = "Linetypes",
        NickName = "Lt",
        Description = "Imported Linetypes",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelHatchPattern
      {
        Name = "Hatch Patterns",
        NickName = "H",
        Description = "Imported Hatch Patterns",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelAnnotationStyle
      {
        Name = "Annotation Styles",
        NickName = "As",
        Description = "Imported Annotation Styles",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelRenderMaterial
      {
        Name = "Materials",
        NickName = "M",
        Description = "Imported Materials",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelInstanceDefinition
      {
        Name = "Block Definitions",
        NickName = "Bd",
        Description = "Block Definitions",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;
    /// <summary>
    /// Saved definitions find this component by this Guid, so changing it stops existing files from
    /// resolving it.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{4CB37955-A5A7-4251-8675-AA136CF9B84D}");
    protected override Bitmap Icon => BitmapExtension.LoadSVG("ImportModel");
    #endregion Constants

    /// <summary>
    /// Documents that survived the previous solution, keyed by path and compared with
    /// GH_FilePathUtils.PathComparer; a file is reloaded from here only while its write time is
    /// unchanged.
    /// </summary>
    private Dictionary<string, ModelFile> _cachedDocs = new Dictionary<string, ModelFile>(Grasshopper.Kernel.GH_FilePathUtils.PathComparer);
    /// <summary>
    /// Documents resolved during the current solution, including null entries for missing files, so
    /// one path is checked and reported only once per solution.
    /// </summary>
    private Dictionary<string, ModelFile> _currentDocs = new Dictionary<string, ModelFile>(Grasshopper.Kernel.GH_FilePathUtils.PathComparer);

    public Component_ImportModel() : base("Import Content", "Import", "Import a model from file", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
      // Starts with its preview turned off.
      Hidden = true;
    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void BeforeSolveInstance()
    {
      // A fresh dictionary each solution, so every path is resolved at most once however many data
      // items SolveInstance runs for.
      _currentDocs = new Dictionary<string, ModelFile>(Grasshopper.Kernel.GH_FilePathUtils.PathComparer);
      base.BeforeSolveInstance();
    }
    protected override void AfterSolveInstance()
    {
      base.AfterSolveInstance();
      // Paths not touched in this solution are dropped from the cache here; _currentDocs stays
      // null until the next BeforeSolveInstance recreates it.
      _cachedDocs = _currentDocs;
      _currentDocs = null;
    }

    #region Internal handling
    /// <summary>
    /// The import flag has three states. True reads the file now. False reuses a cached copy only
    /// if the file is unchanged. Null reuses any cached copy, even a stale one. For example, with a
    /// cached doc whose file changed, null warns and returns the old doc, false warns and returns
    /// false, and true rereads silently.
    /// </summary>
    bool TryGetDocument(string uri, bool? import, out ModelFile document)
    {
      // A hit means this path was already resolved this solution; a stored null, meaning a missing
      // file, returns false without repeating the error.
      if (_currentDocs.TryGetValue(uri, out document))
        return document != null;

      if (!System.IO.File.Exists(uri))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File: '{System.IO.Path.GetFileName(uri)}' does not exist");
        // Stores null so later iterations with the same path stop at the lookup above.
        _currentDocs[uri] = document = null;
        return false;
      }

      if (_cachedDocs.TryGetValue(uri, out document))
      {
        // The entry moves out of the old cache, so if a reread fails it is gone from both
        // dictionaries.
        _cachedDocs.Remove(uri);
        // Exact timestamp equality counts as unchanged, and the cached document is reused without
        // reading the file.
        if (System.IO.File.GetLastWriteTimeUtc(uri) == document.LastWriteTimeUtc)
        {
          _currentDocs[uri] = document;
          return true;
        }
        else if (!(import ?? false))
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"File '{uri}' has changed since last time it was imported.");
        if (!import.HasValue)
        {
          _currentDocs[uri] = document;
          return true;
        }
      }
      else if (!import.HasValue)
        AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, $"File '{uri}' is not imported." + Environment.NewLine + "Use the 'Import' button to effectively import");
      // The file is parsed only when the import is explicitly true.
      if (import ?? false)
      {
        try
        {
          // A null result and a thrown exception are both reported as errors and fall through to
          // the false return.
          document = ModelFile.From(uri);
          if (document != null)
          {
            _currentDocs[uri] = document;
            return true;
          }
          else
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to read file " + System.IO.Path.GetFileName(uri));
          }
        }
        catch (Exception e)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Error during file reading: " + e.Message);
        }
      }
      // Every path that did not store a document ends here with a null document.
      document = null;
      return false;
    }
    #endregion Internal handling

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      // If any read returns false, the iteration stops before any output is set.
      if (!TryGetData(DA, inputs[i++].Param.Name, out string uri)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string nameFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string layerFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string linetypeFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string hatchPatternFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string annotationsFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string materialFilter)) { return; }
      if (!TryGetData(DA, inputs[i++].Param.Name, out string blockFilter)) { return; }
      // The import flag is nullable; a null value is then resolved from the button state.
      if (!TryGetData(DA, inputs[i++].Param.Name, out bool? import)) { return; }

      // The path is rewritten in place to its fully qualified form; a path that cannot be
      // qualified ends the iteration with an error.
      if (!Grasshopper.Kernel.GH_FilePathUtils.TryGetFullyQualifiedPath(ref uri))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{uri}' is not a valid absolute file path.");
        return;
      }
      // This may be null when there is no active document; the base point and unit code below fall
      // back to the origin and 1.0.
      var currentDoc = Grasshopper.Instances.ActiveRhinoDoc;
      import ??= (Attributes as CustomAttributes).Pressed ? true : default(bool?);
      // Import is true here when the button was pressed and the input gave no value; otherwise it
      // stays as the input gave it, possibly null.
      if (TryGetDocument(uri, import, out var newDoc))
      {
        // Both planes share the world axes, so PlaneToPlane is a pure translation. With a file
        // base point of (10,0,0) and an active base point at the origin, the move is (-10,0,0).
        var modelPlane = new Plane(newDoc.ModelBasePoint, Vector3d.XAxis, Vector3d.YAxis);
        var activePlane = new Plane(currentDoc?.ModelBasepoint ?? Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis);
        var modelToWorld = Transform.PlaneToPlane(modelPlane, activePlane);
        // A custom unit system takes precedence over the named unit system.
        if (!newDoc.GetCustomUnitSystem(true, out string _, out double modelMetersPerUnit))
          modelMetersPerUnit = RhinoMath.MetersPerUnit(newDoc.ModelUnitSystem);
        // Without an active document the target is treated as metres.
        double activeMetersPerUnit = 1.0;
        if (currentDoc != null && !currentDoc.GetCustomUnitSystem(true, out string _, out activeMetersPerUnit))
          activeMetersPerUnit = RhinoMath.MetersPerUnit(currentDoc.ModelUnitSystem);
        // modelToWorld *= Scale applies the scale first, about the file base point, then the
        // translation. A file in millimetres (0.001) read into a metre document (1.0) gives a
        // factor of 0.001; the reverse case gives 1000.
        modelToWorld *= Transform.Scale(newDoc.ModelBasePoint, modelMetersPerUnit / activeMetersPerUnit);

        int o = 0;
        // Outputs are set in the order of the outputs array; the transform comes first.
        TrySetData(DA, outputs[o++].Param.Name, () => modelToWorld);
        // A null Path is matched as an empty string, and a null filter skips matching; the same
        // pattern repeats for each table below.
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.Objects.Where(x => nameFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, nameFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.Layers.Where(x => layerFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, layerFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.Linetypes.Where(x => linetypeFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, linetypeFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.HatchPatterns.Where(x => hatchPatternFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, hatchPatternFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.AnnotationStyles.Where(x => annotationsFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, annotationsFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.RenderMaterials.Where(x => materialFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, materialFilter)));
        TrySetDataList(DA, outputs[o++].Param.Name, () => newDoc.InstanceDefinitions.Where(x => blockFilter is null || Utility.LikeOperator((string)x.Path ?? string.Empty, blockFilter)));
      }
    }

    public override void CreateAttributes()
    {
      // Replaces the default attributes so the component draws the Import button whose Pressed
      // state SolveInstance reads.
      m_attributes = new CustomAttributes(this);
    }

    /// <summary>
    /// A button on the component that expires it when clicked and reports Pressed during the
    /// following solution.
    /// </summary>
    class CustomAttributes : ExpireButtonAttributes
    {
      public CustomAttributes(ZuiComponent owner) : base(owner) { }
      protected override string DisplayText => "Import";
      /// <summary>
      /// The button is shown only when no input named "Import" exists, so the input and the button
      /// do not both drive importing.
      /// </summary>
      protected override bool Visible => Owner.Params.IndexOfInputParam("Import") < 0;
    }
  }
}
