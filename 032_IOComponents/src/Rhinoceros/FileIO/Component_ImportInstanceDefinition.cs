/*
 * Loads a model file headlessly into a block definition and outputs it, keeping loaded content
 * between solutions so unchanged files are not reopened. BeforeSolveInstance starts each solution
 * with an empty _currentBlocks map. SolveInstance validates the inputs, builds block attributes
 * and calls TryLoadContent. That method fills them from _currentBlocks, from the previous
 * solution's _cachedBlocks when the file's last write time matches, or by opening the file.
 * AfterSolveInstance then makes the current map the cache, so entries not used in a solution are
 * dropped. A file is opened only when the import value is true, from the Import input or the
 * canvas button.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.FileIO;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ImportInstanceDefinition : ZuiComponent
    {
        #region advanced properties

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{c4e64c79-9e77-410c-96f5-877928c65850}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("ImportInstanceDefinition");

        #endregion

        #region advanced variables

        /// <summary>
        /// Pairs of description and pattern separated by '|', for the file dialog of the path
        /// input; the first entry lets any file be picked.
        /// </summary>
        private const string FileFilter =
            "All files|*.*"

            + "|Rhino 3D Model (*.3dm)|*.3dm"

            + "|3D Studio (*.3ds)|*.3ds"
            + "|3MF (*.3mf)|*.3mf"
            + "|Adobe Illustrator (*.ai)|*.ai"
            + "|AMF (*.amf)|*.amf"
            + "|AutoCAD Drawing (*.dwg)|*.dwg"
            + "|AutoCAD Drawing Exchange (*.dxf)|*.dxf"
            + "|DirectX (*.x)|*.x"
            + "|E57 (*.e57)|*.e57"
            + "|Encapsulated PostScript (*.eps)|*.eps"
            + "|Geometry OFF (*.off)|*.off"
            + "|glTF binary file (*.glb)|*.glb"
            + "|glTF text file (*.gltf)|*.gltf"
            + "|GTS *.gts)|*.gts"
            + "|IGES (*.igs)|*.igs"
            + "|Lightwave (*.lwo)|*.lwo"
            + "|MicroStation (*.dgn)|*.dgn"
            + "|MotionBuilder (*.fbx)|*.fbx"
            + "|Open Inventor (*.iv)|*.iv"
            + "|Recon M (*.m)|*.m"
            + "|OBJ (*.obj)|*.obj"
            + "|PDF (*.pdf)|*.pdf"
            + "|Points (*.pts)|*.pts"
            + "|Polygon (*.ply)|*.ply"
            + "|Raw triangles (*.raw)|*.raw"
            + "|NextEngine Scan (*.scn)|*.scn"
            + "|Scalable Vector Graphics (*.svg)|*.svg"
            + "|SketchUp (*.skp)|*.skp"
            + "|SLC  (*.slc)|*.slc"
            + "|SolidWorks (*.sldprt)|*.sldprt"
            + "|SolidWorks (*.sldasm)|*.sldasm"
            + "|STEP (*.stp)|*.stp"
            + "|STEP (*.step)|*.step"
            + "|STL (*.stl)|*.stl"
            + "|VDA (*.vda)|*.vda"
            + "|VRML (*.vrml)|*.vrml"
            + "|WAMIT (*.gdf)|*.gdf|";

        /// <summary>
        /// Blocks loaded or reused during the running solution, keyed by path; null outside a
        /// solution.
        /// </summary>
        private Dictionary<string, FileReference> _currentBlocks;
        /// <summary>
        /// Blocks from the previous solution; entries are removed as they are looked up, and the
        /// whole map is replaced after each solution.
        /// </summary>
        private Dictionary<string, FileReference> _cachedBlocks = new Dictionary<string, FileReference>(GH_FilePathUtils.PathComparer);

        /// <summary>
        /// SolveInstance reads these by a running index, so their order must match the order and
        /// types of its TryGetData calls.
        /// </summary>
        private readonly static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_FilePath
            {
                Name =  "File Path",
                NickName = "F",
                Description = "Location of the file to use for the block definition.",
                FileFilter = FileFilter
            }),
            new ParamDefinition(
                new Param_Integer
                {
                    Name =  "Update Type",
                    NickName = "T",
                    Description = "Block Definition Update Type: \r\n"
                    + $"{InstanceDefinitionUpdateType.Embedded:D}) Embedded\r\n"
                    + $"{InstanceDefinitionUpdateType.LinkedAndEmbedded:D}) Linked and Embedded\r\n"
                    + $"{InstanceDefinitionUpdateType.Linked:D}) Linked"
                }.SetDefaultValue(InstanceDefinitionUpdateType.Embedded), ParamRelevance.Primary
            ),
            new ParamDefinition(new Param_String
            {
                Name =  "Name",
                NickName = "N",
                Description = "The name of the block definition.",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(
                new Param_Boolean
                {
                    Name =  "Import",
                    NickName = "I",
                    Description = "Import"
                }.SetDefaultValue(false), ParamRelevance.Secondary
            ),
        };

        private readonly static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelInstanceDefinition
            {
                Name =  "Block Definition",
                NickName = "Bd",
                Description = "Block Definition"
            }, ParamRelevance.Primary),
        };
        #endregion

        public Component_ImportInstanceDefinition()
          : base("Import Model Block Definition", "I-Block", "Import a file and create a new block definition.", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory) { }

        #region inputs/outputs

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        #endregion

        #region parameter maintenance and solving

        /// <summary>
        /// Named values are cleared before being added so repeated maintenance passes don't
        /// duplicate them; the index check skips the step when the Update Type input is absent.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            var index = Params.IndexOfInputParam("Update Type");

            if (index >= 0)
            {
                if (Params.Input[index] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("Embedded", (int)InstanceDefinitionUpdateType.Embedded);
                    param.AddNamedValue("Linked and Embedded", (int)InstanceDefinitionUpdateType.LinkedAndEmbedded);
                    param.AddNamedValue("Linked", (int)InstanceDefinitionUpdateType.Linked);
                }
            }
        }

        /// <summary>
        /// A fresh map per solution lets several items that point to the same file share one loaded
        /// block within that solution.
        /// </summary>
        protected override void BeforeSolveInstance()
        {
            _currentBlocks = new Dictionary<string, FileReference>(GH_FilePathUtils.PathComparer);

            base.BeforeSolveInstance();
        }

        /// <summary>
        /// The old cache is emptied and swapped for the current map, so cached entries no item
        /// asked for this time are dropped.
        /// </summary>
        protected override void AfterSolveInstance()
        {
            base.AfterSolveInstance();

            _cachedBlocks.Clear();
            _cachedBlocks = _currentBlocks;
            _currentBlocks = null;
        }

        /// <summary>
        /// Fills attributes with the file's content and returns whether it did. import has three
        /// states: false skips loading entirely, and null only reuses content loaded earlier, with
        /// messages when there is none or it is stale. True also opens the file when it is new or
        /// has changed.
        /// </summary>
        private bool TryLoadContent(ModelInstanceDefinition.Attributes attributes, bool? import)
        {
            if (import == false)
            {
                return false;
            }

            if (!File.Exists(attributes.FilePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"File '{Path.GetFileName(attributes.FilePath)}' does not exist");
                return false;
            }

            // Another item in this solution already used this file, so its content is shared
            // without checking the write time again.
            if (_currentBlocks.TryGetValue(attributes.FilePath, out var reference))
            {
                attributes.CopyContent(reference.Block);
                return true;
            }

            // The entry leaves the old map whether or not it is reused; it only reaches the next
            // cache if it is added to _currentBlocks below.
            if (_cachedBlocks.TryGetValue(attributes.FilePath, out reference))
            {
                _cachedBlocks.Remove(attributes.FilePath);

                // Equal write times mean the file is unchanged since it was loaded, so the cached
                // block is reused.
                if (File.GetLastWriteTime(attributes.FilePath) == reference.LastWriteTime)
                {
                    _currentBlocks.Add(attributes.FilePath, reference);
                    attributes.CopyContent(reference.Block);
                    return true;
                }

                // Without an explicit import the stale content is kept and flagged; with import
                // true the code falls through to reopen the file.
                if (import == null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"File '{attributes.FilePath}' has changed since last time it was imported.");

                    _currentBlocks.Add(attributes.FilePath, reference);
                    attributes.CopyContent(reference.Block);
                    return true;
                }
            }
            else if (import == null)
            {
                // Never loaded and no import requested: only an informational message, and the
                // method returns false.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, $"File '{attributes.FilePath}' is still not imported." + Environment.NewLine + "Use the 'Import' button to effectively import a file");
            }

            if (import == true)
            {
                try
                {
                    // Stays null for every format except DWG/DXF, whose model and layout units are
                    // left unset, and PLY, whose units are set to none; extensions compare
                    // case-insensitively.
                    var openOptions = default(ArchivableDictionary);

                    var extension = Path.GetExtension(attributes.FilePath);

                    if (string.Equals(extension, ".dwg", StringComparison.OrdinalIgnoreCase) ||
                        string.Equals(extension, ".dxf", StringComparison.OrdinalIgnoreCase))
                    {
                        openOptions = new FileDwgReadOptions
                        {
                            ModelUnits = Rhino.UnitSystem.Unset,
                            LayoutUnits = Rhino.UnitSystem.Unset
                        }.ToDictionary();
                    }
                    else if (string.Equals(extension, ".ply", StringComparison.OrdinalIgnoreCase))
                    {
                        openOptions = new FilePlyReadOptions
                        {
                            PLYModelUnits = Rhino.UnitSystem.None
                        }.ToDictionary();
                    }

                    // The headless document is disposed when the try block ends, after its content
                    // has been taken into attrs.
                    using var document = RhinoDoc.OpenHeadless(attributes.FilePath, openOptions);

                    if (document is not null)
                    {
                        // OBJ files get no unit system, set on the opened document rather than
                        // through read options.
                        if (string.Equals(extension, ".obj", StringComparison.OrdinalIgnoreCase))
                        {
                            document.ModelUnitSystem = Rhino.UnitSystem.None;
                            document.PageUnitSystem = Rhino.UnitSystem.None;
                        }

                        // Path becomes the bare file name, e.g. 'C:\parts\Bolt.obj' gives 'Bolt',
                        // and FilePath keeps the path as given.
                        var attrs = ModelInstanceDefinition.Attributes.From(document);
                        {
                            attrs.Path = Path.GetFileNameWithoutExtension(attributes.FilePath);
                            attrs.FilePath = attributes.FilePath;
                        }
                        // The write time recorded here is what the cache check compares against in
                        // later solutions.
                        reference = new FileReference
                        {
                            LastWriteTime = File.GetLastWriteTime(attributes.FilePath),
                            Block = attrs
                        };

                        _currentBlocks.Add(attributes.FilePath.ToLowerInvariant(), reference);
                        attributes.CopyContent(reference.Block);
                        return true;
                    }

                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Failed to open '{attributes.FilePath}'");
                }
                catch (Exception e)
                {
                    // Any exception while reading becomes an error message, and the method returns
                    // false.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Error during file reading: {e.Message}");
                }
            }

            return false;
        }

        /// <summary>
        /// Only File Path is required; the other reads may leave null, which later code treats as
        /// not given.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath)) { return; }

            TryGetData(DA, inputs[index++].Param.Name, out InstanceDefinitionUpdateType? updateType);

            TryGetData(DA, inputs[index++].Param.Name, out string name);

            TryGetData(DA, inputs[index++].Param.Name, out bool? import);

            if (string.IsNullOrWhiteSpace(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid file path.");
                return;
            }

            // An integer that doesn't match a defined update type stops the solution with a
            // warning and no output.
            if (updateType != null && !Enum.IsDefined(typeof(InstanceDefinitionUpdateType), updateType))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{updateType}' is not a valid block definition update type value");
                return;
            }

            // A missing name defaults to the file name without extension, with trailing dots
            // trimmed first, e.g. 'C:\x\Part.3dm.' gives 'Part' rather than 'Part.3dm'.
            name ??= Path.GetFileNameWithoutExtension(filePath.TrimEnd('.'));

            // Given and derived names alike must pass the model's component naming rule.
            if (name != null && !ModelComponent.IsValidComponentName(name))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid block definition name.");
                return;
            }

            // The attributes keep the path exactly as entered; only the local filePath is
            // qualified below.
            var attributes = new ModelInstanceDefinition.Attributes
            {
                Name = name,
                UpdateType = updateType,
                FilePath = filePath
            };

            import ??= (Attributes as CustomAttributes).Pressed ? true : default(bool?);

            // Just before this, a null Import falls back to the button: pressed gives true,
            // unpressed leaves null rather than false, so cached content can still be reused. A
            // path that can't be qualified skips loading, and the block is output without content.
            if (!GH_FilePathUtils.TryGetFullyQualifiedPath(ref filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, $"'{filePath}' is not an absolute file path, and will not be resolved until the block is on the model.");
            }
            else
            {
                TryLoadContent(attributes, import);
            }

            // A comparison with a null update type is false, so this warns only for a set type
            // ordered below LinkedAndEmbedded whose content was not loaded.
            if (attributes.Objects == null && updateType < InstanceDefinitionUpdateType.LinkedAndEmbedded)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Block '{attributes.Name}' is not loaded");
            }

            index = 0;

            // The output is built from the attributes whether or not content was loaded.
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ToModelData());
        }

        public override void CreateAttributes()
        {
            m_attributes = new CustomAttributes(this);
        }

        #endregion

        #region custom action button

        private class CustomAttributes : ExpireButtonAttributes
        {
            public CustomAttributes(ZuiComponent owner) : base(owner) { }

            protected override string DisplayText => "Import";

            /// <summary>
            /// Shown only when the Import input is not on the component.
            /// </summary>
            protected override bool Visible => Owner.Params.IndexOfInputParam("Import") < 0;
        }

        #endregion

        /// <summary>
        /// One loaded file: the write time recorded at load and the block built from it.
        /// </summary>
        private struct FileReference
        {
            public DateTime LastWriteTime;
            public ModelInstanceDefinition Block;
        }
    }
}
