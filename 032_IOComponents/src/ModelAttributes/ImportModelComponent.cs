/*
 * Reads a model file into a headless Rhino document and outputs its model-space objects, layers,
 * linetypes, hatch patterns, annotation styles, materials and block definitions, each filtered by
 * name, plus a transform from the file's base point and units to the active document's. Documents
 * are kept across solutions in two dictionaries keyed by lowercase path. BeforeSolveInstance
 * starts an empty current set, and TryGetDocument either moves a still-valid entry from the cache
 * into that set or reads the file again. AfterSolveInstance then disposes every document that was
 * not reused and makes the current set the new cache. A file is read only when the Import input is
 * true or the Import button is pressed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Drawing;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Drafting.Convert;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Rhinoceros.Annotations.Convert;
using Grasshopper.Rhinoceros.Render.Convert;
using Rhino.DocObjects;
using Rhino.Geometry;


namespace IOComponents.ModelAttributes
{
    public class ImportModelComponent : ZuiComponent
    {
        /// <summary>
        /// Pairs of description and pattern, separated by pipes, for the File Path input's browse
        /// dialog; the first pair lets any file be picked.
        /// </summary>
        private const string FileFilter =
            "All files|*.*" +
            "|3dm files (*.3dm)|*.3dm" +
            "|3D Studio files (*.3ds)|*.3ds" +
            "|3mf files (*.3mf)|*.3mf" +
            "|amf files (*.amf)|*.amf" +
            "|AutoCAD drawing files (*.dwg)|*.dwg" +
            "|AutoCAD exchange files (*.dxf)|*.dxf" +
            "|e57 files (*.e57)|*.e57" +
            "|GTS files (*.gts)|*.gts" +
            "|IGES files (*.igs)|*.igs" +
            "|Open Inventor files (*.iv)|*.iv" +
            "|MotionBuilder files (*.fbx)|*.fbx" +
            "|Lightwave files (*.lwo)|*.lwo" +
            "|Recon M files (*.m)|*.m" +
            "|obj files (*.obj)|*.obj" +
            "|off files (*.off)|*.off" +
            "|pdf files (*.pdf)|*.pdf" +
            "|pts files (*.pts)|*.pts" +
            "|Polygon files (*.ply)|*.ply" +
            "|Raw triangles (*.raw)|*.raw" +
            "|NextEngine Scan (*.scn)|*.scn" +
            "|SketchUp files (*.skp)|*.skp" +
            "|slc files (*.slc)|*.slc" +
            "|SolidWorks (*.sldprt)|*.sldprt" +
            "|SolidWorks (*.sldasm)|*.sldasm" +
            "|STEP files (*.stp)|*.stp" +
            "|stl files (*.stl)|*.stl" +
            "|svg files (*.svg)|*.svg" +
            "|vda files (*.vda)|*.vda" +
            "|vrml files (*.vrml)|*.vrml" +
            "|wamit files (*.gdf)|*.gdf" +
            "|DirectX files (*.x)|*.x" +
            "|ZCorp files (*.zpr)|*.zpr";


        /// <summary>
        /// SolveInstance reads these inputs by position, so each entry's index must match the order
        /// of its TryGetData calls. Reordering entries would hand values to the wrong variables.
        /// The name filters default to "*". Import is secondary; while it is absent, the Import
        /// button on the component is shown instead.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_FilePath { Name = "File Path", NickName = "F", Description = "Location of file.", FileFilter = FileFilter }),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Name", NickName = "N", Description = "Object name filter. A wildcard (*) will return all available objects.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Layer", NickName = "L", Description = "Layer name filter. A wildcard (*) will return all available layers.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Linetype", NickName = "Lt", Description = "Linetype name filter. A wildcard (*) will return all available linetypes.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Hatch Pattern", NickName = "H", Description = "Hatch pattern name filter. A wildcard (*) will return all available hatch patterns.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Annotation Styles", NickName = "As", Description = "Annotation styles name filter. A wildcard (*) will return all available annotation styles.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Materials", NickName = "M", Description = "Material name filter. A wildcard (*) will return all available materials.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String { Name = "Block Definitions", NickName = "Bd", Description = "Block definitions name filter. A wildcard (*) will return all available block definitions.", Access = GH_ParamAccess.item }.SetDefaultValue("*"), ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Boolean { Name = "Import", NickName = "I", Description = "Import" }.SetDefaultValue(false), ZuiComponent.ParamRelevance.Secondary),
        };


        /// <summary>
        /// Outputs are filled by position in SolveInstance, so this order must match the order of
        /// its TrySetData calls.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_Transform { Name = "Model Transform", NickName = "T", Description = "Model to world transform" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelObject { Name = "Objects", NickName = "O", Description = "Imported objects", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelLayer { Name = "Layers", NickName = "L", Description = "Imported layers", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelLinetype { Name = "Linetypes", NickName = "Lt", Description = "Imported Linetypes", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelHatchPattern { Name = "Hatch Patterns", NickName = "H", Description = "Imported Hatch Patterns", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelDimensionStyle { Name = "Annotation Styles", NickName = "As", Description = "Imported Annotation Styles", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelRenderMaterial { Name = "Materials", NickName = "M", Description = "Imported Materials", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelInstanceDefinition { Name = "Block Definitions", NickName = "Bd", Description = "Block Definitions", Access = GH_ParamAccess.list }, ZuiComponent.ParamRelevance.Primary),
        };


        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{4CB37955-A5A7-4251-8675-AA136CF9B84D}");
        protected override Bitmap Icon => UIUtility.LoadSVG("ImportModel");


        /// <summary>
        /// Documents kept from the previous solution, keyed by lowercase path. Any entry not
        /// claimed during the next solution is disposed in AfterSolveInstance.
        /// </summary>
        private Dictionary<string, FileReference> _cachedDocs = new Dictionary<string, FileReference>();
        /// <summary>
        /// Documents used by the solution in progress. It is replaced in BeforeSolveInstance and
        /// set to null in AfterSolveInstance, so it holds entries only while a solution runs.
        /// </summary>
        private Dictionary<string, FileReference> _currentDocs = new Dictionary<string, FileReference>();

        public ImportModelComponent() : base(
          "Import Content", "Import", "Import a model from file",
          ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
            // Turns off the component's preview.
            Hidden = true;
        }


        protected override ParamDefinition[] Inputs => inputs;


        protected override ParamDefinition[] Outputs => outputs;


        /// <summary>
        /// Disposes every cached headless document and empties the cache. Entries already moved to
        /// _currentDocs are no longer here, so documents still in use are not touched.
        /// </summary>
        private void PurgeCachedDocs()
        {
            foreach (var doc in _cachedDocs.Values)
                doc.Document?.Dispose();
            _cachedDocs.Clear();
        }


        protected override void BeforeSolveInstance()
        {
            // A fresh set per solution, so only the files requested in this solution get reused or
            // kept.
            _currentDocs = new Dictionary<string, FileReference>();
            base.BeforeSolveInstance();
        }


        protected override void AfterSolveInstance()
        {
            base.AfterSolveInstance();
            // Anything still in the cache was not requested this solution, for example a path that
            // is no longer an input or a stale copy. It is disposed before the swap so it is not
            // leaked.
            PurgeCachedDocs();
            _cachedDocs = _currentDocs;
            _currentDocs = null;
        }


        /// <summary>
        /// import is tri-state: true reads the file, false never reads it, and null also never
        /// reads it but may return a stale cached copy and posts a prompt when nothing is cached.
        /// Returns true only with a non-null document, which stays owned by _currentDocs and must
        /// not be disposed by the caller.
        /// </summary>
        private bool TryGetDocument(string uri, bool? import, out Rhino.RhinoDoc document)
        {
            // Lowercasing makes paths that differ only in letter case share one cache entry.
            uri = uri.ToLowerInvariant();

            if (!File.Exists(uri))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                                  $"File: '{Path.GetFileName(uri)}' does not exist");
                document = null;
                return false;
            }

            FileReference fileReference;
            // A path already resolved in this solution, for example by an earlier iteration,
            // returns the same document, or false if that attempt failed.
            if (_currentDocs.TryGetValue(uri, out fileReference))
            {
                document = fileReference.Document;
                return document != null;
            }


            if (_cachedDocs.TryGetValue(uri, out fileReference))
            {
                // Removing the entry first keeps PurgeCachedDocs from disposing a document this
                // solution is taking over.
                _cachedDocs.Remove(uri);
                // The write time stored at read time is compared exactly; any change on disk, even
                // with the same content, counts as stale.
                if (File.GetLastWriteTime(uri) == fileReference.LastWriteTime)
                {
                    // The document is reused as is, even when import is true, so pressing Import
                    // on an unchanged file does not read it again.
                    _currentDocs.Add(uri, fileReference);
                    document = fileReference.Document;
                    return true;
                }

                if (import != true)
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Remark,
                                      $"File '{uri}' has changed since last time it was imported.");

                // Neither the input nor the button asked for an import, so the outdated copy is
                // still served. This keeps outputs alive until the user reimports, and the remark
                // above tells them the copy is old.
                if (import == null && fileReference.Document != null)
                {
                    _currentDocs.Add(uri, fileReference);
                    document = fileReference.Document;
                    return true;
                }

                // The stale document is disposed. The entry is still stored, with a null Document,
                // so later lookups in this solution reach the early return above. Those lookups
                // then hand back null with a false result.
                fileReference.Document?.Dispose();
                // FileReference is a struct, so clearing the local copy does not change any stored
                // entry; the indexer assignment below writes the cleared copy into _currentDocs.
                fileReference.Document = null;
                _currentDocs[uri] = fileReference;
            }

            else if (import == null)
                AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, "File '"
                    + uri + "' is not imported." + Environment.NewLine +
                    "Use the 'Import' button to effectively import");

            
            // Read the whole file if 'Import' was just pressed
            if (import != null && import == true)
            {
                // Any exception while reading becomes a warning instead of failing the solution,
                // and the method returns false.
                try
                {
                    fileReference = new FileReference()
                    {
                        LastWriteTime = File.GetLastWriteTime(uri)
                    };


                    // The template path is null, so the headless document starts without a
                    // template file.
                    fileReference.Document = Rhino.RhinoDoc.CreateHeadless(null);

                    var doc = Instances.ActiveRhinoDoc;
                    // Tolerances and units are copied only when there is an active document other
                    // than the new headless one. Without an active document, the headless defaults
                    // are kept.
                    if (doc != null && !doc.Equals(fileReference.Document))
                    {
                        fileReference.Document.ModelAbsoluteTolerance = doc.ModelAbsoluteTolerance;
                        fileReference.Document.ModelAngleToleranceRadians = doc.ModelAngleToleranceRadians;
                        fileReference.Document.ModelUnitSystem = doc.ModelUnitSystem;
                    }

                    // A failed import leaves no document behind: it is disposed at once and the
                    // null check below reports the failure.
                    if (!fileReference.Document.Import(uri))
                    {
                        fileReference.Document.Dispose();
                        fileReference.Document = null;
                    }


                    if (fileReference.Document != null)
                    {
                        // Clearing the modified flag marks the freshly imported content as
                        // unchanged.
                        fileReference.Document.Modified = false;
                        // The indexer overwrites any null-document entry stored above for a stale
                        // file.
                        _currentDocs[uri.ToLowerInvariant()] = fileReference;
                        document = fileReference.Document;
                        return true;
                    }
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                        "File could not be read");
                }
                catch (Exception e)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                        "Error during file reading: " + e.Message);
                }
            }
            document = null;
            return false;
        }


        public override void RemovedFromDocument(GH_Document document)
        {
            // When the component leaves the canvas, the headless documents it kept are disposed so
            // they do not outlive it.
            base.RemovedFromDocument(document);
            PurgeCachedDocs();
        }


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Docstring: Location of file.
            int i_index = 0;
            string i;
            // Each failed TryGetData ends the solution with no outputs set; i_index advances in
            // step with the inputs array.
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out i)) return;

            // Docstring: Object name filter. A wildcard (*) will return all available objects.
            string nameFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out nameFilter)) return;

            // Docstring: Layer name filter. A wildcard (*) will return all available layers.
            string layerFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out layerFilter)) return;

            // Docstring: Linetype name filter. A wildcard (*) will return all available linetypes.
            string linetypeFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out linetypeFilter)) return;

            // Docstring: Hatch pattern name filter. A wildcard (*) will return all available hatch patterns.
            string hatchPatternFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out hatchPatternFilter)) return;

            // Docstring: Annotation styles name filter. A wildcard (*) will return all available annotation styles.
            string annotationsFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out annotationsFilter)) return;

            // Docstring: Material name filter. A wildcard (*) will return all available materials.
            string materialFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out materialFilter)) return;

            // Docstring: Block definitions name filter. A wildcard (*) will return all available block definitions.
            string blockFilter;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out blockFilter)) return;

            // Docstring: Import
            bool? importContent;
            if (!TryGetData(DA, inputs[i_index++].Param.Name, out importContent)) return;



            // With no path given, nothing is looked up and no outputs are set.
            if (string.IsNullOrEmpty(i)) return;

            // Get document
            Rhino.RhinoDoc doc = Instances.ActiveRhinoDoc;
            // When the Import value is null, a pressed button stands in for true. Otherwise it
            // stays null, which serves a cached copy without reading. A wired Import value always
            // wins over the button.
            importContent = importContent == null
                ? ((CustomAttributes) Attributes).Pressed ? true : (bool?) null
                : importContent;

            if (TryGetDocument(i, importContent, out var newDoc))
            {
                // Calculate the model to world transform.
                var modelPlane = new Plane(
                    newDoc.ModelBasepoint,
                    Vector3d.XAxis, Vector3d.YAxis);
                // With no active document the world base point is the origin.
                var worldPlane = new Plane(
                    doc?.ModelBasepoint ?? Point3d.Origin,
                    Vector3d.XAxis, Vector3d.YAxis);
                // This moves the file's base point onto the active document's base point, with no
                // rotation since both planes use the world X and Y axes.
                var modelToWorld = Transform.PlaneToPlane(modelPlane, worldPlane);
                // upp is meters per unit of the file, taken from its custom unit system or, when
                // there is none, from its model unit system.
                double upp = 1;
                if (!newDoc.GetCustomUnitSystem(true, out var unitName, out upp))
                    upp = Rhino.RhinoMath.MetersPerUnit(newDoc.ModelUnitSystem);
                // wupp is the same measure for the active document; it stays 1, meters, when there
                // is no active document.
                double wupp = 1;
                if (doc != null &&
                    !doc.GetCustomUnitSystem(true, out unitName, out wupp))
                    wupp = Rhino.RhinoMath.MetersPerUnit(doc.ModelUnitSystem);
                // The scale about the file's base point is applied before the plane move. For a
                // file in millimeters (0.001) and an active document in meters (1), the factor is
                // 0.001, so a point 1000 units from the file's base point ends up 1 unit from the
                // world base point.
                modelToWorld *= Transform.Scale(newDoc.ModelBasepoint, upp / wupp);

                // Set outputs

                int o_index = 0;
                // Every output is handed over as a delegate, and o_index advances in step with the
                // outputs array.
                TrySetData(DA, outputs[o_index++].Param.Name, () => modelToWorld);

                // Hidden and locked objects are included, and the name filter is passed to Rhino's
                // enumerator. Objects in layout space are dropped, so only model-space objects are
                // output.
                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.Objects.GetObjectList(new ObjectEnumeratorSettings {
                        NameFilter = nameFilter, HiddenObjects = true, LockedObjects = true})
                        .Where(x => x.Attributes.Space == ActiveSpace.ModelSpace)
                        .Select(x => new GH_ModelObject(x)));

                // A null filter keeps every layer; otherwise names are matched by LikeOperator
                // against the pattern, where the default "*" keeps all. The tables below are
                // filtered the same way.
                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.Layers
                        .Where(x => layerFilter == null || x.Name.LikeOperator(layerFilter))
                        .Select(x => new GH_ModelLayer(x)));

                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.Linetypes
                        .Where(x => linetypeFilter == null || x.Name.LikeOperator(linetypeFilter))
                        .Select(x => new GH_ModelLinetype(x)));

                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.HatchPatterns
                        .Where(x => hatchPatternFilter == null || x.Name.LikeOperator(hatchPatternFilter))
                        .Select(x => new GH_ModelHatchPattern(x)));

                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.DimStyles
                        .Where(x => annotationsFilter == null || x.Name.LikeOperator(annotationsFilter))
                        .Select(x => new GH_ModelDimensionStyle(x)));

                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.RenderMaterials
                        .Where(x => materialFilter == null || x.Name.LikeOperator(materialFilter))
                        .Select(x => new GH_ModelRenderMaterial(x)));

                TrySetDataList(DA, outputs[o_index++].Param.Name,
                    () => newDoc.InstanceDefinitions
                        .Where(x => blockFilter == null || x.Name.LikeOperator(blockFilter))
                        .Select(x => new GH_ModelInstanceDefinition(x)));
            }
        }


        /// <summary>
        /// Swaps in attributes that draw the Import button, whose pressed state SolveInstance
        /// reads.
        /// </summary>
        public override void CreateAttributes()
            => m_attributes = new CustomAttributes(this);


        // UI
        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner) { }
            protected override string DisplayText => "Import";
            /// <summary>
            /// The button is shown only while the component has no input parameter named "Import",
            /// so a wired Import input takes the button's place.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Import") < 0;
        }

        /// <summary>
        /// Pairs a headless document with the file's last write time at read time; Document is null
        /// after a failed or stale read.
        /// </summary>
        private struct FileReference
        {
            public Rhino.RhinoDoc Document;
            public DateTime LastWriteTime;
        }
    }
}
