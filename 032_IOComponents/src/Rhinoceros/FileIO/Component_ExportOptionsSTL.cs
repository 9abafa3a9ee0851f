/*
 * Builds STL write options from two flags and an optional meshing setting and emits them as a
 * model export options value. SolveInstance reads the three inputs in order and returns early if
 * any read fails. It applies the declared defaults to empty flags and resolves missing mesh
 * settings against the owning document before wrapping the options for output.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.FileIO;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptionsSTL : ZuiComponent
    {
        // The inputs of the component - defined once as static.
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition((new Param_Boolean { Name = "Binary", NickName = "B", Description = "Export in binary form.", Optional = true }).SetDefaultValue(true)),
            new ParamDefinition((new Param_Boolean { Name = "Open Objects", NickName = "Oo", Description = "Export open objects.", Optional = true }).SetDefaultValue(true)),
            new ParamDefinition((new Param_ModelMeshingParameters { Name = "Mesher Settings", NickName = "Ms", Description = "Meshing parameters.", Optional = true }).SetDefaultValue(ModelMeshingParameters.Unset))
        };
        // The outputs of the component - defined once as static.
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new IOComponents.Rhinoceros.FileIO.Params.Param_ModelExportOptions { Name = "Options", NickName = "O", Description = "The export options" })
        };
        public override Guid ComponentGuid => new Guid("{8B0EECF8-4025-4C8C-8B5C-3ABE07079EB2}");
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        protected override Bitmap Icon => Resources.ExportOptions_24x24;
        public Component_ExportOptionsSTL()
          : base("Export Options STL", "EO-STL", "Construct a STL export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        protected override ParamDefinition[] Inputs => Component_ExportOptionsSTL.inputs;
        protected override ParamDefinition[] Outputs => Component_ExportOptionsSTL.outputs;
        public override void VariableParameterMaintenance()
        {
            // The STL inputs carry no named values, so maintenance only defers to the base class.
            base.VariableParameterMaintenance();
        }
        // The main function of the component.
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (!TryGetData<bool>(DA, "Binary", out var binary))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Open Objects", out var openObjects))
            {
                return;
            }

            // The Mesher Settings input is declared as model meshing parameters but is read here
            // as Rhino MeshingParameters. A null result means no settings came in.
            if (!TryGetData<MeshingParameters>(DA, "Mesher Settings", out var mesherSettings))
            {
                return;
            }

            FileStlWriteOptions options = new FileStlWriteOptions
            {
                BinaryFile = binary ?? true,
                ExportOpenObjects = openObjects ?? true
            };
            // With no mesh settings, the unset model settings are turned into MeshingParameters
            // using the Rhino document of the Grasshopper document this component belongs to.
            // OnPingDocument can return null, and the ?. operator then passes null instead of
            // throwing.
            options.MeshingParameters = mesherSettings ?? ModelMeshingParameters.Unset.ToMeshingParameters(OnPingDocument()?.RhinoDocument);
            // ModelExportOptions.Cast wraps the STL options in the type the Options output holds.
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
