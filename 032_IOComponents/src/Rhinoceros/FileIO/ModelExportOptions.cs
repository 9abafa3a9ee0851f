/*
 * Wraps an exporter as a Grasshopper data value and turns Rhino file-write option objects into
 * such values. Cast unwraps any goo wrapper and then matches on the option object's type. Some
 * formats get a dedicated exporter type that takes the option object directly. The rest go to
 * ModelExporter_XXX with a display name, the options as a dictionary, and the file extensions that
 * format accepts. Instances never serialize, cast, or expose a script value, and Exporter is fixed
 * at construction.
 */
using Grasshopper.Kernel.Types;
using GH_IO;
using GH_IO.Serialization;
using System;
using System.Linq;
using Rhino.FileIO;
using Rhino;
using Rhino.Collections;

namespace IOComponents.Rhinoceros.FileIO
{
    public class ModelExportOptions : IGH_Goo, GH_ISerializable
    {
        /// <summary>
        /// Set only by a constructor; the public parameterless constructor leaves it null.
        /// </summary>
        internal readonly ModelExporter Exporter;

        public string TypeName => "Export Options";

        public string TypeDescription => "A set of options for file export";

        /// <summary>
        /// Always reports valid, even when Exporter is null.
        /// </summary>
        public bool IsValid => true;

        public string IsValidWhyNot => null;

        public IGH_GooProxy EmitProxy() => null;

        public bool CastFrom(object source) => false;

        public bool CastTo<T>(out T target)
        {
            target = default;
            return false;
        }

        /// <summary>
        /// Returning null here means Cast, when given a ModelExportOptions, unwraps it to null and
        /// finds no matching case.
        /// </summary>
        public object ScriptVariable() => null;

        /// <summary>
        /// Both Write and Read report failure, so nothing about the chosen exporter is stored in a
        /// Grasshopper file.
        /// </summary>
        public bool Write(GH_IWriter writer) => false;

        public bool Read(GH_IReader reader) => false;

        /// <summary>
        /// The duplicate takes over this instance's Exporter field as it is; no new exporter is
        /// built.
        /// </summary>
        public IGH_Goo Duplicate() => new ModelExportOptions(this);

        public ModelExportOptions()
        {
        }

        private ModelExportOptions(ModelExportOptions other)
        {
            Exporter = other.Exporter;
        }

        internal ModelExportOptions(ModelExporter exporter)
        {
            Exporter = exporter;
        }

        /// <summary>
        /// Reads Exporter.Format, so it needs an instance built with an exporter rather than by the
        /// parameterless constructor.
        /// </summary>
        public override string ToString() => TypeName + " : " + Exporter.Format;

        /// <summary>
        /// Returns null for input that no case matches and for input whose exporter construction
        /// throws.
        /// </summary>
        public static ModelExportOptions Cast(object data)
        {
            // Goo is unwrapped to its script value first, so a wrapped option object reaches the
            // same type cases as a bare one.
            if (data is IGH_Goo goo) data = goo.ScriptVariable();

            // The empty catch makes any exception thrown while converting or building an exporter
            // end in the null return below.
            try
            {
                switch (data)
                {
                    case FileWriteOptions f3dm:
                        return new ModelExporter_3DM(f3dm);
                    case File3dsWriteOptions f3ds:
                        return new ModelExporter_XXX("3D Studio", f3ds.ToDictionary(), ".3ds");
                    case File3mfWriteOptions f3mf:
                        return new ModelExporter_3MF(f3mf);
                    case FileAiWriteOptions fai:
                        return new ModelExporter_XXX("Adobe Illustrator", fai.ToDictionary(), ".ai");
                    case FileAmfWriteOptions famf:
                        return new ModelExporter_XXX("AMF", famf.ToDictionary(), ".amf");
                    case FileCdWriteOptions fcd:
                        return new ModelExporter_XXX("Cult3D", fcd.ToDictionary(), ".cd");
                    case FileCsvWriteOptions fcsv:
                        return new ModelExporter_XXX("Object Properties", fcsv.ToDictionary(), ".csv");
                    case FileDwgWriteOptions fdwg:
                        return new ModelExporter_XXX("AutoCAD Drawing", fdwg.ToDictionary(), ".dwg", ".dxf");
                    case FileFbxWriteOptions ffbx:
                        return new ModelExporter_XXX("MotionBuilder", ffbx.ToDictionary(), ".fbx");
                    case FileGltfWriteOptions fgltf:
                        return new ModelExporter_GLTF(fgltf);
                    case FileGtsWriteOptions fgts:
                        return new ModelExporter_XXX("GTS (GNU Triangulated Surface)", fgts.ToDictionary(), ".gts");
                    case FileIgsWriteOptions figs:
                        return new ModelExporter_IGES(figs);
                    case FileLwoWriteOptions flwo:
                        return new ModelExporter_XXX("LightWave", flwo.ToDictionary(), ".lwo");
                    case FileNwdWriteOptions fnwd:
                        ModelExporter me;
                        // Every NavisWorks version except v2 goes to the NWD exporter; v2 alone
                        // goes to NWC.
                        if (fnwd.Version != NavisWorksVersion.v2) me = new ModelExporter_NWD(fnwd);
                        else me = new ModelExporter_NWC(fnwd);
                        return me;
                    case FileObjWriteOptions fobj:
                        return new ModelExporter_OBJ(fobj);
                    case FilePlyWriteOptions fply:
                        return new ModelExporter_PLY(fply);
                    case FilePovWriteOptions fpov:
                        return new ModelExporter_XXX("POV-Ray", fpov.ToDictionary(), ".pov");
                    case FileRawWriteOptions fraw:
                        return new ModelExporter_XXX("Raw Triangles", fraw.ToDictionary(), ".raw");
                    case FileSatWriteOptions fsat:
                        return new ModelExporter_XXX("ACIS", fsat.ToDictionary(), ".sat");
                    case FileSkpWriteOptions fskp:
                        return new ModelExporter_XXX("SketchUP", fskp.ToDictionary(), ".skp");
                    case FileSlcWriteOptions fslc:
                        return new ModelExporter_SLC(fslc);
                    case FileStlWriteOptions fstl:
                        return new ModelExporter_STL(fstl);
                    case FileStpWriteOptions fstp:
                        return new ModelExporter_XXX("STEP", fstp.ToDictionary(), ".stp", ".step");
                    case FileTxtWriteOptions ftxt:
                        return new ModelExporter_XXX("Points", ftxt.ToDictionary(), ".txt");
                    case FileUdoWriteOptions fudo:
                        return new ModelExporter_XXX("Moray UDO", fudo.ToDictionary(), ".udo");
                    case FileUsdWriteOptions fusd:
                        return new ModelExporter_XXX("USD", fusd.ToDictionary(), ".usd", ".usda", ".usdc", ".usdz");
                    case FileVdaWriteOptions fvda:
                        return new ModelExporter_XXX("VDA", fvda.ToDictionary(), ".vda");
                    case FileVrmlWriteOptions fvrml:
                        return new ModelExporter_XXX("VRML", fvrml.ToDictionary(), ".vrml", ".wrl");
                    case FileX3dvWriteOptions fx3dv:
                        return new ModelExporter_XXX("X3D", fx3dv.ToDictionary(), ".x3dv");
                    case FileXamlWriteOptions fxaml:
                        return new ModelExporter_XXX("XAML", fxaml.ToDictionary(), ".xaml");
                    case FileX_TWriteOptions fxt:
                        return new ModelExporter_XXX("Parasolid", fxt.ToDictionary(), ".x_t");
                    // A plain dictionary is accepted only if it has both ".Format" and
                    // ".Extensions" string entries. Extensions are split on ';' and only pieces
                    // starting with '.' are kept, so ".usd;.usda;x" yields ".usd" and ".usda".
                    // Pieces are not trimmed, so " .usda" is dropped.
                    case ArchivableDictionary dict when dict.TryGetString(".Format", out var a_format)
                                                     && dict.TryGetString(".Extensions", out var a_extensions):
                        return new ModelExporter_XXX(a_format, dict, a_extensions.Split(';').Where(x => x.StartsWith(".")).ToArray());
                }
            }
            catch { }

            return null;
        }
    }
}
