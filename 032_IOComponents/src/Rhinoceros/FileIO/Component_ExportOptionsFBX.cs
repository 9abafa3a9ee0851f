/*
 * Builds a Grasshopper output of FBX export options from five optional inputs. The input and
 * output parameter lists are static arrays handed to the base class. VariableParameterMaintenance
 * gives the integer inputs named choices. SolveInstance reads the inputs and rejects out-of-range
 * values, then fills in defaults. It combines version and binary into one file type, builds a
 * FileFbxWriteOptions and emits it cast to ModelExportOptions.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Rhinoceros.FileIO.Params;
using Rhino.FileIO;
using Rhino.Geometry;
using System;
using System.Drawing;
using FileType = Rhino.FileIO.FileFbxWriteOptions.FileType;
using MaterialType = Rhino.FileIO.FileFbxWriteOptions.MaterialType;
using ObjectType = Rhino.FileIO.FileFbxWriteOptions.ObjectType;
using ParamDef = IOComponents.ZuiComponent.ParamDefinition;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptionsFBX : ZuiComponent
    {
        /// <summary>
        /// Grasshopper matches saved definitions to this component by this GUID, so changing it
        /// orphans existing instances.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{9303579A-F2A2-4E5F-B6D1-DECAF27CC773}");

        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        protected override Bitmap Icon => Properties.Resources.ExportOptions_24x24;

        public Component_ExportOptionsFBX() : base(
            "Export Options FBX", "EO-FBX",
            "Construct a FBX export options set.",
            ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
        }

        /// <summary>
        /// The Name strings here are the lookup keys used by VariableParameterMaintenance and
        /// SolveInstance, so renaming an input here without updating those calls breaks the
        /// lookups.
        /// </summary>
        private static readonly ParamDef[] inputs = new ParamDef[]
        {
            new ParamDef(new Param_Integer { Name = "Version", NickName = "V", Description = "The file version.", Optional = true }.SetDefaultValue(7)),
            new ParamDef(new Param_Boolean { Name = "Binary", NickName = "B", Description = "Export in binary form.", Optional = true }.SetDefaultValue(true)),
            new ParamDef(new Param_Integer { Name = "Object Type", NickName = "Ot", Description = "Export object type.", Optional = true }.SetDefaultValue((int)ObjectType.Surfaces)),
            new ParamDef(new Param_Integer { Name = "Material Type", NickName = "Mt", Description = "Export Material type.", Optional = true }.SetDefaultValue((int)MaterialType.Lambert)),
            new ParamDef(new Param_ModelMeshingParameters { Name = "Mesher Settings", NickName = "Ms", Description = "Meshing parameters.", Optional = true }.SetDefaultValue(ModelMeshingParameters.Unset)),
        };

        protected override ParamDef[] Inputs => inputs;
        private static readonly ParamDef[] outputs = new ParamDef[]
        {
            new ParamDef(new Param_ModelExportOptions { Name = "Options", NickName = "O", Description = "The export options" }),
        };

        protected override ParamDef[] Outputs => outputs;

        /// <summary>
        /// Reattaches the named choices shown for the Version, Object Type and Material Type
        /// inputs.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            // IndexOfInputParam returns a negative index when no input has this name, so a missing
            // input is skipped.
            int versionIndex = Params.IndexOfInputParam("Version");
            if (versionIndex >= 0)
            {
                // The type test keeps a replaced or non-integer parameter from being given named
                // values.
                if (Params.Input[versionIndex] is Param_Integer param_version)
                {
                    // Clearing first keeps repeated maintenance calls from stacking duplicate
                    // entries.
                    param_version.ClearNamedValues();
                    param_version.AddNamedValue("Version 7", 7);
                    param_version.AddNamedValue("Version 6", 6);
                }
            }

            int otIndex = Params.IndexOfInputParam("Object Type");
            if (otIndex >= 0)
            {
                if (Params.Input[otIndex] is Param_Integer param_ot)
                {
                    param_ot.ClearNamedValues();
                    param_ot.AddNamedValue("Surfaces", (int)ObjectType.Surfaces);
                    param_ot.AddNamedValue("Meshes", (int)ObjectType.Meshes);
                }
            }

            int mtIndex = Params.IndexOfInputParam("Material Type");
            if (mtIndex >= 0)
            {
                if (Params.Input[mtIndex] is Param_Integer param_mt)
                {
                    param_mt.ClearNamedValues();
                    param_mt.AddNamedValue("Lambert", (int)MaterialType.Lambert);
                    param_mt.AddNamedValue("Phong", (int)MaterialType.Phong);
                }
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // If any read reports failure, the solve stops here and sets no output.
            if (!TryGetData(DA, "Version", out int? version)) return;
            if (!TryGetData(DA, "Binary", out bool? binary)) return;
            if (!TryGetData(DA, "Object Type", out ObjectType? objectType)) return;
            if (!TryGetData(DA, "Material Type", out MaterialType? materialType)) return;
            if (!TryGetData(DA, "Mesher Settings", out MeshingParameters meshingSettings)) return;

            // A null version compares false on both sides, so an empty input passes, while 5 or 8
            // raises an error and stops the solve.
            if (version < 6 || version > 7) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid version."); return; }
            // Rejects integers that match no ObjectType member; a null value is allowed through
            // and later falls back to the enum default.
            if (objectType != null && !Enum.IsDefined(typeof(ObjectType), (ObjectType)objectType)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid Object Type."); return; }
            if (materialType != null && !Enum.IsDefined(typeof(MaterialType), (MaterialType)materialType)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid Material Type."); return; }

            // These fallbacks match the defaults declared on the Version and Binary inputs.
            if (version == null) version = 7;
            if (binary == null) binary = true;

            // Version and binary select one of four file types: for example, version 6 with binary
            // false gives ASCII_6, and version 7 with binary true gives Binary_7. Versions other
            // than 6 or 7 were already rejected.
            FileType fileType = default;
            if (version != null)
                fileType = version switch { 6 => binary.Value ? (FileType.Binary_6) : (FileType.ASCII_6), 7 => binary.Value ? (FileType.Binary_7) : (FileType.ASCII_7), _ => default, };

            // Without Mesher Settings, the meshing comes from converting the unset model
            // parameters against this component's Rhino document. When no document is found, null
            // is passed instead.
            FileFbxWriteOptions options = new()
            {
                SaveFileAs = fileType,
                SaveObjectsAs = objectType ?? default,
                SaveMaterialsAs = materialType ?? default,
                MeshingParameters = meshingSettings ?? ModelMeshingParameters.Unset.ToMeshingParameters(OnPingDocument()?.RhinoDocument),
            };

            // The options are passed to the output inside a lambda that casts them to
            // ModelExportOptions.
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
