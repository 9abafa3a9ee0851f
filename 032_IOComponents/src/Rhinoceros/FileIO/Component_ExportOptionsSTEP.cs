/*
 * Builds a STEP write-options object from a schema number and three flags and emits it as a model
 * export options value. VariableParameterMaintenance labels the integer Schema input with the
 * schema names. SolveInstance reads the four inputs and stops on a read failure or an undefined
 * schema number. It then fills unset inputs with their defaults before wrapping the options for
 * output.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;
using Rhino;
using Rhino.FileIO;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptionsSTEP : ZuiComponent
    {
        // The inputs of the component - defined once as static.
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition( new Param_Integer { Name = "Schema", NickName = "S", Description = "The file schema.", Optional = true }),
            new ParamDefinition((new Param_Boolean { Name = "Split Closed Surfaces", NickName = "Scs", Description = "Export closed surfaces split.", Optional = true }).SetDefaultValue(false)),
            new ParamDefinition((new Param_Boolean { Name = "Export Trims", NickName = "Et", Description = "Export surface trims.", Optional = true }).SetDefaultValue(false)),
            new ParamDefinition((new Param_Boolean { Name = "Export Black", NickName = "Eb", Description = "Export black geometry with no color.", Optional = true }).SetDefaultValue(true))
        };
        // The outputs of the component - defined once as static.
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new IOComponents.Rhinoceros.FileIO.Params.Param_ModelExportOptions { Name = "Options", NickName = "O", Description = "The export options" })
        };
        public override Guid ComponentGuid => new Guid("{68855901-F46D-40AC-9174-97766DBCFAF4}");
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        protected override Bitmap Icon => Resources.ExportOptions_24x24;
        public Component_ExportOptionsSTEP()
          : base("Export Options STEP", "EO-STEP", "Construct a STEP export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        protected override ParamDefinition[] Inputs => Component_ExportOptionsSTEP.inputs;
        protected override ParamDefinition[] Outputs => Component_ExportOptionsSTEP.outputs;
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            if (Params.IndexOfInputParam("Schema") is int index && index >= 0 && Params.Input[index] is Param_Integer input)
            {
                // Clearing before adding keeps a single copy of each schema name when maintenance
                // runs more than once. The entries are added with AP242 first rather than in
                // numeric order.
                input.ClearNamedValues();
                input.AddNamedValue("AP242", 3);
                input.AddNamedValue("AP214 Automotive Design", 1);
                input.AddNamedValue("AP214 Automotive Design CC2", 2);
                input.AddNamedValue("AP203 Control Design", 0);
            }
        }
        // The main function of the component.
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A read that fails returns at once with no output. A successful read of an empty
            // optional input leaves a null, which the ?? operators further down replace.
            if (!TryGetData<FileStpWriteOptions.StepSchema>(DA, "Schema", out var schema))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Split Closed Surfaces", out var splitClosedSurfaces))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Export Trims", out var exportTrims))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Export Black", out var exportBlack))
            {
                return;
            }

            // A schema number the StepSchema enum does not define gives an error message and no
            // options.
            if (schema.HasValue && !Enum.IsDefined(typeof(FileStpWriteOptions.StepSchema), schema.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid schema.");
                return;
            }
            // An empty schema defaults to 3, the AP242 entry, and the Min/Max pair holds any value
            // within 0 to 3. The Export Trims input sets Export2dCurves, and empty flags default
            // to false, false and true as the inputs declare.
            FileStpWriteOptions options = new FileStpWriteOptions
            {
                Schema = (FileStpWriteOptions.StepSchema)Math.Max(0, Math.Min((int?)schema ?? 3, 3)),
                SplitClosedSurfaces = splitClosedSurfaces ?? false,
                Export2dCurves = exportTrims ?? false,
                ExportBlack = exportBlack ?? true
            };

            // ModelExportOptions.Cast converts the finished STEP options into the type that the
            // Options output parameter holds.
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }

    }
}
