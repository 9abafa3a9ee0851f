/*
 * Builds a Rhino STEP write-options object from one optional integer Schema input and outputs it
 * wrapped as model export options. VariableParameterMaintenance labels the Schema input's integer
 * values with schema names. SolveInstance reads that input, bounds it to the schema enum's range
 * and emits the result through the Options output.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Rhinoceros.FileIO.Params;
using IOComponents.Rhinoceros.Params;
using IOComponents.Rhinoceros.Types;
using System;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptionsSTP : ZuiComponent
    {
        #region Inputs/Outputs

        /// <summary>
        /// The Schema input is optional, so SolveInstance has to handle a missing value as well as
        /// out-of-range integers.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Integer { Name = "Schema", NickName = "S", Description = "The file schema.", Optional = true }),
        };
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelExportOptions { Name = "Options", NickName = "O", Description = "The export options" })
        };
        #endregion

        #region Infromational overrides
        public override Guid ComponentGuid => new Guid("{68855901-F46D-40AC-9174-97766DBCFAF4}");
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.ExportOptions_24x24;
        #endregion

        #region Constructor
        public Component_ExportOptionsSTP() : base("Export Options STP", "EO-STP", "Construct a STP export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }
        #endregion

        #region Inputs / Outputs
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            int schemaIndex = Params.IndexOfInputParam("Schema");
            if (schemaIndex >= 0 && Params.Input[schemaIndex] is Param_Integer schemaParam)
            {
                // Clearing first stops repeated maintenance calls from stacking duplicate labels
                // on the same parameter.
                schemaParam.ClearNamedValues();
                schemaParam.AddNamedValue("AP203 Control Design", 0);
                schemaParam.AddNamedValue("AP214 Automotive Design", 1);
                schemaParam.AddNamedValue("AP214 Automotive Design CC2", 2);
                schemaParam.AddNamedValue("AP242", 3);
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the read helper reports failure, the method returns before any output is set.
            if (!TryGetData<Rhino.FileIO.FileStpWriteOptions.StepSchema>(DA, "Schema", out var schema))
                return;

            // A missing schema falls back to AP242. The value is then clamped between 0 and AP242,
            // so an input of -5 becomes 0 and anything above AP242 becomes AP242.
            var options = new Rhino.FileIO.FileStpWriteOptions()
            {
                Schema = (Rhino.FileIO.FileStpWriteOptions.StepSchema)Math.Max(0, Math.Min((int)(schema ?? Rhino.FileIO.FileStpWriteOptions.StepSchema.AP242), (int)Rhino.FileIO.FileStpWriteOptions.StepSchema.AP242)),
            };

            // The cast runs inside a delegate handed to the output helper rather than beforehand.
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
        #endregion
    }
}
