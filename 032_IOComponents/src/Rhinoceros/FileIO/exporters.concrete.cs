/*
 * Writes a prepared Rhino document to one file format per class. Most classes derive from
 * ModelExporter_XXX, which keeps a format name, a set of extensions and an option dictionary and
 * passes them to RhinoDoc.Export. Subclasses first move the document to a unit system the format
 * accepts, scaling the geometry, and then hand off to the base export. The 3DM, OBJ, PLY and SLC
 * exporters skip the dictionary and call a format-specific writer with typed options. Because the
 * units are changed on the document that is passed in, that document leaves Export in its
 * converted units.
 */
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Display;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.PlugIns;
using System.Collections.Generic;
using System.Linq;

namespace IOComponents.Rhinoceros.FileIO
{
    /// <summary>
    /// Base for the exporters that go through RhinoDoc.Export. The options are a key/value
    /// dictionary whose keys depend on the target format.
    /// </summary>
    internal class ModelExporter_XXX : DocumentModelExporter
    {
        readonly string _Format;
        readonly string[] _Extensions;
        /// <summary>
        /// This one dictionary is reused by every Export call on the instance, so anything a
        /// subclass writes into it stays there for later calls.
        /// </summary>
        protected readonly ArchivableDictionary Options;

        public override string Format { get => _Format; }
        public override string[] Extensions => _Extensions;

        public ModelExporter_XXX(string format, ArchivableDictionary options = default, params string[] extensions)
        {
            _Format = format;
            _Extensions = extensions;
            // A null options argument becomes an empty dictionary, so subclasses can read and
            // write Options without checking for null.
            Options = options ?? new ArchivableDictionary();
        }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // Custom units are swapped for a standard unit before exporting: model space becomes
            // meters and page space becomes millimeters. Passing true scales the geometry so it
            // keeps its physical size.
            if (document.ModelUnitSystem == UnitSystem.CustomUnits)
                document.AdjustModelUnitSystem(UnitSystem.Meters, true);
            if (document.PageUnitSystem == UnitSystem.CustomUnits)
                document.AdjustPageUnitSystem(UnitSystem.Millimeters, true);

            // Returns whatever RhinoDoc.Export reports for this path and these options.
            return document.Export(filePath, Options);
        }
    }
    /// <summary>
    /// Writes the native .3dm format through Write3dmFile instead of the dictionary-based export.
    /// </summary>
    internal sealed class ModelExporter_3DM : DocumentModelExporter
    {
        readonly FileWriteOptions Options;

        public override string Format => "Rhino 3D Model";
        public override string[] Extensions => new[] { ".3dm" };

        public ModelExporter_3DM() { }
        public ModelExporter_3DM(FileWriteOptions options) => Options = options;
        public override bool Export(RhinoDoc document, string filePath)
        {
            // With no supplied options a new FileWriteOptions is used. When options were supplied,
            // the two Suppress flags are set on that shared instance and stay set after the call.
            var writeOptions = Options ?? new FileWriteOptions();
            writeOptions.SuppressAllInput = true;
            writeOptions.SuppressDialogBoxes = true;
            return document.Write3dmFile(filePath, writeOptions);
        }
    }
    internal sealed partial class ModelExporter_3MF : ModelExporter_XXX
    {
        public ModelExporter_3MF() : this(default) { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // Works on a clone, so the values filled in from the document below never end up in
            // the shared Options.
            var options = Options.Clone();
            // Title falls back to the document name only when the key is missing or empty. For
            // example, a caller's "Title" of "Part A" is kept, but "" is replaced by the name, or
            // by "" if the document has no name.
            if (!options.TryGetString("Title", out var title) || string.IsNullOrEmpty(title))
                options["Title"] = document.Name ?? string.Empty;

            if (!options.TryGetString("Description", out var description) || string.IsNullOrEmpty(description))
                options["Description"] = document.Notes ?? string.Empty;

            // Each document user string is added under a "metadata:" prefix unless the options
            // already hold a non-empty value for it. For example, key "Author" becomes
            // "metadata:Author".
            var strings = document.Strings;
            for (int i = 0; i < strings.Count; i++)
            {
                var metaKey = $"metadata:{strings.GetKey(i)}";
                if (!options.TryGetString(metaKey, out var metaValue) || string.IsNullOrEmpty(metaValue))
                    options[metaKey] = strings.GetValue(i);
            }

            // Model and page units are forced to millimeters before the export runs.
            document.AdjustModelUnitSystem(UnitSystem.Millimeters, true);
            document.AdjustPageUnitSystem(UnitSystem.Millimeters, true);
            return document.Export(filePath, options);
        }
    }
    internal sealed class ModelExporter_GLTF : ModelExporter_XXX
    {
        public ModelExporter_GLTF() : this(default) { }
        /// <summary>
        /// The typed glTF options are turned into a dictionary. A null argument reaches the base as
        /// null and becomes an empty dictionary there.
        /// </summary>
        public ModelExporter_GLTF(FileGltfWriteOptions options) : base("glTF", options?.ToDictionary(), ".glb", ".gltf") { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // glTF output always uses meters for both model and page space, and the geometry is
            // scaled to match.
            document.AdjustModelUnitSystem(UnitSystem.Meters, true);
            document.AdjustPageUnitSystem(UnitSystem.Meters, true);
            return base.Export(document, filePath);
        }
    }
    internal sealed class ModelExporter_IGES : ModelExporter_XXX
    {
        /// <summary>
        /// The model units that the IGES export accepts as they are. Any other unit is converted
        /// first.
        /// </summary>
        static readonly SortedSet<UnitSystem> SupportedUnits = new SortedSet<UnitSystem>()
        {
            UnitSystem.Microns,
            UnitSystem.Millimeters,
            UnitSystem.Centimeters,
            UnitSystem.Meters,
            UnitSystem.Kilometers,
            UnitSystem.Microinches,
            UnitSystem.Mils,
            UnitSystem.Inches,
            UnitSystem.Feet,
            UnitSystem.Miles
        };

        public ModelExporter_IGES() : this(default) { }
        public ModelExporter_IGES(FileIgsWriteOptions options) : base("IGES", options?.ToDictionary(), ".igs", ".iges") { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            if (!SupportedUnits.Contains(document.ModelUnitSystem))
            {
                // ToUnitSystem picks a unit from the supported set based on the model units, and
                // falls back to millimeters when it returns null. The page unit is derived from
                // the model units too, not from the page units.
                document.AdjustModelUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
                document.AdjustPageUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
            }

            // Records the model unit, adjusted if needed, as its integer enum value, with a scale
            // of 1. Both values overwrite whatever the caller set in the shared Options, on every
            // call.
            Options["Units"] = (int)document.ModelUnitSystem;
            Options["Scale"] = 1d;
            return base.Export(document, filePath);
        }
    }
    /// <summary>
    /// Shared unit handling for the two Navisworks formats. Unsupported model units are converted
    /// to a supported one, or to millimeters, before the base export runs.
    /// </summary>
    internal abstract class ModelExporter_Navisworks : ModelExporter_XXX
    {
        static readonly SortedSet<UnitSystem> SupportedUnits = new SortedSet<UnitSystem>()
        {
            UnitSystem.Millimeters,
            UnitSystem.Centimeters,
            UnitSystem.Meters,
            UnitSystem.Kilometers,
            UnitSystem.Inches,
            UnitSystem.Feet,
            UnitSystem.Miles
        };
        public ModelExporter_Navisworks(string name, ArchivableDictionary options, params string[] extensions) : base(name, options, extensions) { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            if (!SupportedUnits.Contains(document.ModelUnitSystem))
            {
                document.AdjustModelUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
                document.AdjustPageUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
            }
            return base.Export(document, filePath);
        }
    }
    internal sealed partial class ModelExporter_NWC : ModelExporter_Navisworks
    {
        public ModelExporter_NWC() : this(default) { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // Fails without writing when a "Version" option exists and is not 2. With no "Version"
            // key the export goes ahead.
            if (Options.TryGetInteger("Version", out var version) && version != 2)
                return false;

            return base.Export(document, filePath);
        }
    }
    internal sealed partial class ModelExporter_NWD : ModelExporter_Navisworks
    {
        public ModelExporter_NWD() : this(default) { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // The reverse of the NWC check: only an explicit "Version" of 2 is refused, and a
            // missing key is allowed.
            if (Options.TryGetInteger("Version", out var version) && version == 2)
                return false;

            return base.Export(document, filePath);
        }
    }
    internal sealed class ModelExporter_OBJ : DocumentModelExporter
    {
        readonly FileObjWriteOptions Options;

        public override string Format => "OBJ";
        public override string[] Extensions => new[] { ".obj" };

        public ModelExporter_OBJ() : this(default) { }
        public ModelExporter_OBJ(FileObjWriteOptions options) => Options = options;
        public override bool Export(RhinoDoc document, string filePath)
        {
            // Temporary write settings: no dialogs or prompts, the whole document rather than a
            // selection, and the document path left unchanged. The using declaration disposes them
            // when Export returns.
            using var options = new FileWriteOptions()
            {
                UpdateDocumentPath = false,
                SuppressAllInput = true,
                SuppressDialogBoxes = true,
                WriteSelectedObjectsOnly = false
            };

            var objOptions = Options;
            // Saves the caller's WriteOptions so the finally block can put them back. Without
            // that, the shared Options object would keep pointing at the disposed settings created
            // above.
            var options_ = objOptions?.WriteOptions;
            try
            {
                if (objOptions is object)
                    objOptions.WriteOptions = options;
                else
                    objOptions = new FileObjWriteOptions(options)
                    {
                        ActualFilePathOnMac = filePath,
                        EolType = FileObjWriteOptions.AsciiEol.Lf,
                        ObjectType = FileObjWriteOptions.GeometryType.Nurbs,
                        TrimCurveType = FileObjWriteOptions.CurveType.Polyline,
                        PolylineType = FileObjWriteOptions.PolylineExportType.PointsOnly,
                        NgonMode = FileObjWriteOptions.NGons.NonPlanarOrConvexOrConcaveOrSelfIntersecting,
                        SubDMeshType = FileObjWriteOptions.SubDMeshing.Surface,
                        UseDisplayColorForMaterial = false,
                        ExportVcs = true,
                        ExportObjectNames = FileObjWriteOptions.ObjObjectNames.NoObjectNames,
                        ExportGroupNameLayerNames = FileObjWriteOptions.ObjGroupNames.LayerAsGroup,
                        SortObjGroups = false
                    };

                // Only WriteFileResult.Success counts as success. Every other result returns
                // false.
                return FileObj.Write(filePath, document, objOptions) == WriteFileResult.Success;
            }
            finally { objOptions.WriteOptions = options_; }
        }
    }
    internal sealed class ModelExporter_PLY : DocumentModelExporter
    {
        readonly FilePlyWriteOptions Options;
        public override string Format => "PLY";
        public override string[] Extensions => new[] { ".ply" };

        public ModelExporter_PLY() : this(default) { }
        public ModelExporter_PLY(FilePlyWriteOptions options) => Options = options;
        public override bool Export(RhinoDoc document, string filePath)
        {
            using var options = new FileWriteOptions()
            {
                UpdateDocumentPath = false,
                SuppressAllInput = true,
                SuppressDialogBoxes = true,
                WriteSelectedObjectsOnly = false
            };

            var plyOptions = Options;
            // Same save-and-restore of WriteOptions as the OBJ exporter, so the caller's PLY
            // options are left as they were.
            var options_ = plyOptions?.WriteOptions;
            try
            {
                if (plyOptions is object)
                    plyOptions.WriteOptions = options;
                else
                    plyOptions = new FilePlyWriteOptions(options)
                    {
                        UseSimpleDialog = true,
                        ExportASCII = true,
                        ExportDoubles = false,
                        ExportNormals = true,
                        ExportColors = false,
                        ExportMaterial = false,
                        MeshingParameters = MeshingParameters.Default
                    };

                return FilePly.Write(filePath, document, plyOptions) == WriteFileResult.Success;
            }
            finally { plyOptions.WriteOptions = options_; }
        }
    }
    internal sealed class ModelExporter_SLC : DocumentModelExporter
    {
        readonly FileSlcWriteOptions Options;
        /// <summary>
        /// SLC accepts only millimeters or inches, so any other model unit goes through
        /// ToUnitSystem, falling back to millimeters.
        /// </summary>
        static readonly SortedSet<UnitSystem> SupportedUnits = new SortedSet<UnitSystem>()
        {
            UnitSystem.Millimeters,
            UnitSystem.Inches
        };

        public override string Format => "SLC";
        public override string[] Extensions => new[] { ".slc" };

        public ModelExporter_SLC() : this(default) { }
        public ModelExporter_SLC(FileSlcWriteOptions options) => Options = options;
        public override bool Export(RhinoDoc document, string filePath)
        {
            if (!SupportedUnits.Contains(document.ModelUnitSystem))
            {
                document.AdjustModelUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
                document.AdjustPageUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits) ?? UnitSystem.Millimeters, true);
            }

            // A new FileSlcWriteOptions is used when none were supplied.
            return FileSlc.Write(filePath, document, Options ?? new FileSlcWriteOptions());
        }
    }
    internal sealed partial class ModelExporter_STL : ModelExporter_XXX
    {
        public ModelExporter_STL() : this(default) { }
        public override bool Export(RhinoDoc document, string filePath)
        {
            // STL output is always in millimeters, and the geometry is scaled to match.
            document.AdjustModelUnitSystem(UnitSystem.Millimeters, true);
            document.AdjustPageUnitSystem(UnitSystem.Millimeters, true);
            return base.Export(document, filePath);
        }
    }
}
