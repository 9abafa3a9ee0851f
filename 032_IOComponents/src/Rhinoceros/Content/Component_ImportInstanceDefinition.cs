/*
 * Imports an external file into a headless Rhino document and turns its model-space objects into a
 * block definition output. Opened documents are cached by lowercased path across solutions.
 * BeforeSolveInstance starts an empty current set, and TryGetDocument moves reused documents from
 * the cache into it or opens new ones. AfterSolveInstance then disposes whatever was not reused
 * and makes the current set the new cache. Whether a file is actually read depends on a
 * three-state import flag, taken from the Import input or, when that input is absent, from the
 * button attribute.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Content
{
    public class Component_ImportInstanceDefinition : ZuiComponent
    {
        #region SDK
        public override Grasshopper.Kernel.GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{c4e64c79-9e77-410c-96f5-877928c65850}");
        protected override Bitmap Icon => BitmapExtension.LoadSVG("ImportInstanceDefinition");

        /// <summary>
        /// Documents kept from the previous solution, keyed by lowercased path; AfterSolveInstance
        /// disposes any entry that the next solution does not claim.
        /// </summary>
        private Dictionary<string, FileReference> _cachedDocs = new Dictionary<string, FileReference>();
        /// <summary>
        /// Documents used in the current solution; it is filled only between BeforeSolveInstance
        /// and AfterSolveInstance, and set to null after that.
        /// </summary>
        private Dictionary<string, FileReference> _currentDocs = new Dictionary<string, FileReference>();
        public Component_ImportInstanceDefinition()
          : base("Import Model Block Definition", "Import Definition", "Import a file and create a new block definition.",
              ModuleOptions.ComponentsCategory,
              ModuleOptions.ModelSubcategory)
        {
        }

        private const string FileFilter =
                "All files|*.*|" +
                "Rhino 3D Model (*.3dm)|*.3dm|" +
                "3D Studio (*.3ds)|*.3ds|" +
                "3MF (*.3mf)|*.3mf|" +
                "Adobe Illustrator (*.ai)|*.ai|" +
                "AMF (*.amf)|*.amf|" +
                "AutoCAD Drawing (*.dwg)|*.dwg|" +
                "AutoCAD Drawing Exchange (*.dxf)|*.dxf|" +
                "DirectX (*.x)|*.x|" +
                "E57 (*.e57)|*.e57|" +
                "Encapsulated PostScript (*.eps)|*.eps|" +
                "Geometry OFF (*.off)|*.off|" +
                "glTF binary file (*.glb)|*.glb|" +
                "glTF text file (*.gltf)|*.gltf|" +
                "GTS *.gts)|*.gts|" +
                "IGES (*.igs)|*.igs|" +
                "Lightwave (*.lwo)|*.lwo|" +
                "MicroStation (*.dgn)|*.dgn|" +
                "MotionBuilder (*.fbx)|*.fbx|" +
                "Open Inventor (*.iv)|*.iv|" +
                "Recon M (*.m)|*.m|" +
                "OBJ (*.obj)|*.obj|" +
                "PDF (*.pdf)|*.pdf|" +
                "Points (*.pts)|*.pts|" +
                "Polygon (*.ply)|*.ply|" +
                "Raw triangles (*.raw)|*.raw|" +
                "NextEngine Scan (*.scn)|*.scn|" +
                "Scalable Vector Graphics (*.svg)|*.svg|" +
                "SketchUp (*.skp)|*.skp|" +
                "SLC  (*.slc)|*.slc|" +
                "SolidWorks (*.sldprt)|*.sldprt|" +
                "SolidWorks (*.sldasm)|*.sldasm|" +
                "STEP (*.stp)|*.stp|" +
                "STL (*.stl)|*.stl|" +
                "VDA (*.vda)|*.vda|" +
                "VRML (*.vrml)|*.vrml|" +
                "WAMIT (*.gdf)|*.gdf|"
            ;

        /// <summary>
        /// SolveInstance reads these with an incrementing index, so file path, update type, name
        /// and import flag must stay in this order.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_FilePath
                {
                  Name = "File Path",
                  NickName = "F",
                  Description = "Location of the file to use for the block definition.",
                FileFilter = FileFilter
                }
            ),
            new ParamDefinition(
                new Param_Integer
                {
                    Name = "Update Type",
                    NickName = "T",
                    Description = $"Block Definition Update Type: \r\n" +
                    $"{(int)InstanceDefinitionUpdateType.Static}) Embedded\r\n" +
                    $"{(int)InstanceDefinitionUpdateType.LinkedAndEmbedded}) Linked and Embedded\r\n" +
                    $"{(int)InstanceDefinitionUpdateType.Linked}) Linked",
                }.SetDefaultValue(InstanceDefinitionUpdateType.Static),
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Name",
                    NickName = "N",
                    Description = "The name of the block definition.",
                    Optional = true,
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name = "Import",
                    NickName = "I",
                    Description = "Import",
                }
                .SetDefaultValue(false),
                ParamRelevance.Secondary
            ),
        };

        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition (
                new Param_ModelInstanceDefinition
                {
                    Name = "Block Definition",
                    NickName = "Bd",
                    Description = "Block Definition"
                },
                ParamRelevance.Primary
            )
        };

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The lookup is by name, so nothing happens when the Update Type input is missing;
        /// clearing first keeps repeated maintenance calls from stacking duplicate named values.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            int idx = Params.IndexOfInputParam("Update Type");
            if (idx >= 0 && Params.Input[idx] is Param_Integer param)
            {
                param.ClearNamedValues();
                param.AddNamedValue("Embedded", (int)InstanceDefinitionUpdateType.Static);
                param.AddNamedValue("Linked and Embedded", (int)InstanceDefinitionUpdateType.LinkedAndEmbedded);
                param.AddNamedValue("Linked", (int)InstanceDefinitionUpdateType.Linked);
            }
        }

        /// <summary>
        /// Disposes every document still in the cache and empties it; documents already moved to
        /// _currentDocs are not touched here.
        /// </summary>
        private void PurgeCachedDocs()
        {
            foreach (var file_reference in _cachedDocs.Values)
            {
                file_reference.Document.Dispose();
            }
            _cachedDocs.Clear();
        }

        protected override void BeforeSolveInstance()
        {
            // A fresh dictionary each solution, so only documents requested in this solution
            // survive the swap in AfterSolveInstance.
            _currentDocs = new Dictionary<string, FileReference>();
            base.BeforeSolveInstance();
        }

        protected override void AfterSolveInstance()
        {
            base.AfterSolveInstance();
            // Anything still in _cachedDocs was not requested this solution, because
            // TryGetDocument removes each entry it reuses; those headless documents are disposed
            // before the swap.
            PurgeCachedDocs();
            _cachedDocs = _currentDocs;
            _currentDocs = null;
        }

        /// <summary>
        /// Pairs an open headless document with the file's write time when it was loaded, which is
        /// compared later to detect edits to the file.
        /// </summary>
        private struct FileReference
        {
            public RhinoDoc Document;
            public DateTime LastWriteTime;
        }
        /// <summary>
        /// Adds an Import button to the component; SolveInstance reads its pressed state as an
        /// import request.
        /// </summary>
        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner)
              : base(owner)
            { }

            protected override string DisplayText => "Import";

            /// <summary>
            /// The button shows only while no input named Import exists, so the input and the
            /// button never both drive the import.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Import") < 0;
        }

        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }
        #endregion SDK

        #region Solver
        /// <summary>
        /// Import false never opens anything. Null only reuses a cached document, warning if the
        /// file changed since it was loaded. True reuses an unchanged cached document or reads the
        /// file again. For example, for a cached file edited since its last load, null yields the
        /// old document plus a warning, while true disposes it and reopens the file.
        /// </summary>
        private bool TryGetDocument(string uri, bool? import, out RhinoDoc document)
        {
            if (import is false)
            {
                document = null;
                return false;
            }
            // Open file and account for possible renaming
            uri = uri.ToLowerInvariant();
            if (!File.Exists(uri))
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error,
                    $"File '{Path.GetFileName(uri)}' does not exist");
                document = null;
                return false;
            }
            // Lookups use the lowercased path as key, so paths that differ only in case share one
            // entry; a document already claimed in this solution is returned as is.
            if (_currentDocs.TryGetValue(uri, out var fileRef))
            {
                document = fileRef.Document;
                return true;
            }
            if (_cachedDocs.TryGetValue(uri, out fileRef))
            {
                // Taking the entry out of the cache keeps AfterSolveInstance from disposing it
                // when it is reused, and leaves no old entry behind when it is replaced.
                _cachedDocs.Remove(uri);
                // check if file was changed
                if (File.GetLastWriteTime(uri) == fileRef.LastWriteTime)
                {
                    _currentDocs.Add(uri, fileRef);
                    document = fileRef.Document;
                    return true;
                }
                else if (import is null)
                {
                    AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning,
                        $"File '{uri}' has changed since last time it was imported.");
                    _currentDocs.Add(uri, fileRef);
                    document = fileRef.Document;
                    return true;
                }
                else
                {
                    // Changed file with an explicit import: the old document is disposed and
                    // control falls through to reading the file again below.
                    fileRef.Document.Dispose();
                }
            }
            else if (import is null)
            {
                // No cached copy and no import request: only an informational message is added,
                // and the method returns false.
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Blank,
                   $"File '{uri}' is still not imported." +
                    $"{Environment.NewLine}Use the 'Import' button to effectively import a file");
            }
            // Reached for a file that is not cached, or after an outdated cache entry was
            // disposed; only an explicit true reads the file.
            if (import is true)
            {
                try
                {
                    fileRef = new FileReference()
                    {
                        LastWriteTime = File.GetLastWriteTime(uri)
                    };
                    // .3dm files open directly as documents; other formats are imported into an
                    // empty headless document.
                    if (uri.EndsWith(".3dm", StringComparison.OrdinalIgnoreCase))
                    {
                        fileRef.Document = RhinoDoc.OpenHeadless(uri);
                    }
                    else
                    {
                        fileRef.Document = RhinoDoc.CreateHeadless(null);
                        var currentRhinoDoc = Instances.ActiveRhinoDoc;
                        // Copies tolerances and the unit system from the active Rhino document, if
                        // there is one, so the import runs under the same settings.
                        if (!(currentRhinoDoc is null) && !currentRhinoDoc.Equals(fileRef.Document))
                        {
                            fileRef.Document.ModelAbsoluteTolerance = currentRhinoDoc.ModelAbsoluteTolerance;
                            fileRef.Document.ModelAngleToleranceRadians = currentRhinoDoc.ModelAngleToleranceRadians;
                            fileRef.Document.ModelUnitSystem = currentRhinoDoc.ModelUnitSystem;
                        }
                        // A failed import disposes the blank document and leaves Document null,
                        // which the check below reports as unreadable.
                        if (!fileRef.Document.Import(uri))
                        {
                            fileRef.Document.Dispose();
                            fileRef.Document = null;
                        }
                    }
                    // Both branches meet here; a non-null document is stored under the path and
                    // returned.
                    if (fileRef.Document is RhinoDoc _document)
                    {
                        // Clears the modified flag before the document is kept in the current set.
                        _document.Modified = false;
                        _currentDocs.Add(uri.ToLowerInvariant(), fileRef);
                        document = _document;
                        return true;
                    }
                    else
                    {
                        AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, "File could not be read");
                    }
                }
                catch (Exception e)
                {
                    // Exceptions while opening or importing become an error message, and the
                    // method returns false.
                    AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, "Error during file reading: " + e.Message);
                }
            }
            document = null;
            return false;
        }

        /// <summary>
        /// Removing the component disposes the cached documents, so they do not stay open after it
        /// is gone.
        /// </summary>
        public override void RemovedFromDocument(GH_Document document)
        {
            base.RemovedFromDocument(document);
            PurgeCachedDocs();
        }

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            int i = 0;

            string file_path;
            {
                // A missing file path ends the solve; the other inputs may be absent and then stay
                // null.
                if (!TryGetData(DA, inputs[i++].Param.Name, out file_path)) { return; }
            }

            InstanceDefinitionUpdateType? update_type;
            {
                TryGetData(DA, inputs[i++].Param.Name, out update_type);
            }

            string name;
            {
                TryGetData(DA, inputs[i++].Param.Name, out name);
            }

            bool? doImport;
            {
                TryGetData(DA, inputs[i++].Param.Name, out doImport);
            }

            if (string.IsNullOrEmpty(file_path))
            {
                return;
            }

            // An integer that matches no defined member of the enum, such as 7, gives a warning
            // and no output.
            if (update_type is InstanceDefinitionUpdateType _type &&
                !Enum.IsDefined(typeof(InstanceDefinitionUpdateType), _type))
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, $"'{update_type}' is not a valid block definition update type value");
                return;
            }
            // Without a name, the file name without its extension is used; for example,
            // "C:\parts\bolt.3dm" becomes "bolt".
            name = name ?? Path.GetFileNameWithoutExtension(file_path.TrimEnd('.'));
            // Check whether instance name follows Rhino rules
            if (name != null && !ModelComponent.IsValidComponentName(name))
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid block definition name.");
                return;
            }
            // Name, update type and path are set even when no document is loaded, so a definition
            // is output either way.
            var attributes = new ModelInstanceDefinition.Attributes
            {
                Name = (ModelContentName) name,
                UpdateType = update_type,
                FilePath = file_path,
            };

            // A value on the Import input wins. Otherwise a pressed button means true and an
            // unpressed one means null, which uses the cache without reading the file.
            if (TryGetDocument(file_path, doImport ?? ((Attributes as CustomAttributes).Pressed ? true : (bool?)null), out var doc))
            {
                var settings = new ObjectEnumeratorSettings
                {
                    HiddenObjects = true,
                    LockedObjects = true,
                };
                // Hidden and locked objects are included, but only those in model space; layout
                // objects are left out.
                attributes.Objects = doc.Objects.GetObjectList(settings).Where(x => x.Attributes.Space == ActiveSpace.ModelSpace).Select(x => new ModelObject(x)).ToArray();
                attributes.Notes = doc.Notes ?? string.Empty;
                attributes.UserText = new ModelUserText(doc);
            }
            // Objects stays null when no document was obtained. The lifted comparison is false for
            // a null update type, so only update types below LinkedAndEmbedded, such as Static,
            // give this warning.
            if (attributes.Objects == null &&
                update_type < InstanceDefinitionUpdateType.LinkedAndEmbedded)
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, $"Block '{attributes.Name}' is not loaded");
            }

            // Output data
            i = 0;
            {
                // The output value is built by a delegate passed to TrySetData.
                TrySetData(DA, outputs[i++].Param.Name, () => attributes.ToModelData());
            }
        }
        #endregion Solver
    }
}
