/*
 * Keeps a case-insensitive registry from file extension to exporter, filled once by the static
 * constructor with dedicated exporter types and generic ModelExporter_XXX entries named by format.
 * Each exporter supplies a format name and its extensions, from which a dialog filter string is
 * built, and FileFilters joins these for every registered format. TryGetExporter resolves an
 * extension in two steps. For anything other than .3dm it first checks installed file-export
 * plug-ins, then it lets explicit export options or the registry choose the exporter.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Model;
using Rhino;
using Rhino.PlugIns;
using System;
using System.Collections.Generic;
using System.Linq;

namespace IOComponents.Rhinoceros.FileIO
{
    internal abstract class ModelExporter
    {
        /// <summary>
        /// Keys are extensions with the leading dot, compared ignoring case, so .STL and .stl reach
        /// the same exporter. An exporter with several extensions is stored once per extension.
        /// </summary>
        static readonly SortedDictionary<string, ModelExporter> Exporters = new SortedDictionary<string, ModelExporter>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// SortedDictionary.Add throws on a repeated key, so each extension can be registered only
        /// once. A duplicate here would make the static constructor fail and leave the type
        /// unusable.
        /// </summary>
        static ModelExporter()
        {
            RegisterExporter<ModelExporter_3DM>();
            RegisterExporter(new ModelExporter_XXX("3D Studio", extensions: new string[] { ".3ds" }));
            RegisterExporter<ModelExporter_3MF>();
            RegisterExporter(new ModelExporter_XXX("Adobe Illustrator", extensions: new string[] { ".ai" }));
            RegisterExporter(new ModelExporter_XXX("AMF", extensions: new string[] { ".amf" }));
            RegisterExporter(new ModelExporter_XXX("Cult3D", extensions: new string[] { ".cd" }));
            RegisterExporter(new ModelExporter_XXX("Object Properties", extensions: new string[] { ".csv" }));
            RegisterExporter(new ModelExporter_XXX("AutoCAD Drawing", extensions: new string[] { ".dwg", ".dxf" }));
            RegisterExporter(new ModelExporter_XXX("MotionBuilder", extensions: new string[] { ".fbx" }));
            RegisterExporter(new ModelExporter_XXX("GHS Geometry", extensions: new string[] { ".gf" }));
            RegisterExporter(new ModelExporter_XXX("GHS Part Maker", extensions: new string[] { ".pm" }));
            RegisterExporter<ModelExporter_GLTF>();
            RegisterExporter(new ModelExporter_XXX("GTS (GNU Triangulated Surface)", extensions: new string[] { ".gts" }));
            RegisterExporter<ModelExporter_IGES>();
            RegisterExporter(new ModelExporter_XXX("Google Earth", extensions: new string[] { ".kml", ".kmz" }));
            RegisterExporter(new ModelExporter_XXX("LightWave", extensions: new string[] { ".lwo" }));
            RegisterExporter<ModelExporter_NWC>();
            RegisterExporter<ModelExporter_NWD>();
            RegisterExporter<ModelExporter_OBJ>();
            RegisterExporter<ModelExporter_PLY>();
            RegisterExporter(new ModelExporter_XXX("POV-Ray", extensions: new string[] { ".pov" }));
            RegisterExporter(new ModelExporter_XXX("Raw Triangles", extensions: new string[] { ".raw" }));
            RegisterExporter(new ModelExporter_XXX("RenderMan", extensions: new string[] { ".rib" }));
            RegisterExporter(new ModelExporter_XXX("ACIS", extensions: new string[] { ".sat" }));
            RegisterExporter(new ModelExporter_XXX("SketchUP", extensions: new string[] { ".skp" }));
            RegisterExporter<ModelExporter_SLC>();
            RegisterExporter<ModelExporter_STL>();
            RegisterExporter(new ModelExporter_XXX("STEP", extensions: new string[] { ".stp", ".step" }));
            RegisterExporter(new ModelExporter_XXX("Scalable Vector Graphics", extensions: new string[] { ".svg" }));
            RegisterExporter(new ModelExporter_XXX("Points", extensions: new string[] { ".txt" }));
            RegisterExporter(new ModelExporter_XXX("Moray UDO", extensions: new string[] { ".udo" }));
            RegisterExporter(new ModelExporter_XXX("USD", extensions: new string[] { ".usd", ".usda", ".usdc", ".usdz" }));
            RegisterExporter(new ModelExporter_XXX("VDA", extensions: new string[] { ".vda" }));
            RegisterExporter(new ModelExporter_XXX("VRML", extensions: new string[] { ".wrl", ".vrml" }));
            RegisterExporter(new ModelExporter_XXX("Windows Metafile", extensions: new string[] { ".wmf" }));
            RegisterExporter(new ModelExporter_XXX("X3D", extensions: new string[] { ".x3dv" }));
            RegisterExporter(new ModelExporter_XXX("XGL", extensions: new string[] { ".xgl" }));
            RegisterExporter(new ModelExporter_XXX("XAML", extensions: new string[] { ".xaml" }));
            RegisterExporter(new ModelExporter_XXX("Parasolid", extensions: new string[] { ".x_t" }));
        }
        public abstract string Format { get; }
        public abstract string[] Extensions { get; }
        /// <summary>
        /// Produces one description and pattern pair. For example, Format AutoCAD Drawing with .dwg
        /// and .dxf gives AutoCAD Drawing (*.dwg; *.dxf)|*.dwg;*.dxf.
        /// </summary>
        public string Filter => $"{Format} ({string.Join("; ", Extensions.Select(ext => "*" + ext))})|{string.Join(";", Extensions.Select(ext => "*" + ext))}";
        public abstract bool Export(ModelInstanceDefinition content, string filePath, IGH_ActiveObject activeObject);
        /// <summary>
        /// The descending sort on a boolean puts the 3DM exporter first, and the rest follow by
        /// format name. Distinct collapses the repeated values of exporters registered under
        /// several extensions before the filters are joined with |.
        /// </summary>
        public static string FileFilters => string.Join("|", Exporters.Values.OrderByDescending(x => x is ModelExporter_3DM).ThenBy(x => x.Format).Distinct().Select(x => x.Filter));
        /// <summary>
        /// Lets an exporter be used wherever ModelExportOptions is expected by wrapping it in a new
        /// options object.
        /// </summary>
        public static implicit operator ModelExportOptions(ModelExporter exporter) => new ModelExportOptions(exporter);
        public static bool TryGetExporter(string extension, ModelExportOptions options, out ModelExporter exporter)
        {
            exporter = null;
            // The extension must be non-null and include its leading dot, because it is prefixed
            // with * for matching and Substring(1) strips the dot for the name. A .3dm extension
            // skips the plug-in check entirely.
            if (!extension.Equals(".3dm", StringComparison.OrdinalIgnoreCase))
            {
                var plugins =
                    from x in PlugIn.GetInstalledPlugIns(false).Select(x => PlugIn.GetPlugInInfo(x.Key)).OfType<PlugInInfo>()
                    orderby x.ShipsWithRhino descending
                    where x.PlugInType == PlugInType.FileExport
                    select x;

                foreach (var plugin in plugins)
                {
                    // A FileTypeExtensions entry may hold several patterns separated by
                    // semicolons, so each entry is split and matched against *.ext, ignoring case.
                    if (plugin.FileTypeExtensions.Any(x => x.Split(';').Contains("*" + extension, StringComparer.OrdinalIgnoreCase)))
                    {
                        // A match yields a generic exporter named by the upper-cased extension,
                        // for example .obj gives OBJ. It is built whether or not the registry
                        // already has an entry for that extension.
                        exporter = new ModelExporter_XXX(extension.Substring(1).ToUpperInvariant(), extensions: new string[] { extension });
                        break;
                    }
                }
                // If no installed export plug-in handles the extension, the lookup fails and
                // exporter stays null.
                if (exporter is null) return false;
            }

            // Explicit options take precedence over both the plug-in result and the registry.
            // Without options, a registered exporter replaces the generic one, and otherwise the
            // generic exporter from the plug-in scan is kept.
            if (options is object) exporter = options.Exporter;
            else if (Exporters.TryGetValue(extension, out var candidate)) exporter = candidate;

            return true;
        }
        /// <summary>
        /// Only subclasses can construct exporters.
        /// </summary>
        protected ModelExporter() { }
        static void RegisterExporter<T>() where T : ModelExporter, new() => RegisterExporter(new T());
        static void RegisterExporter(ModelExporter exporter)
        {
            // One instance is stored under each of its extensions, which is why FileFilters needs
            // Distinct.
            foreach (var extension in exporter.Extensions)
            {
                Exporters.Add(extension, exporter);
            }
        }
    }
}
