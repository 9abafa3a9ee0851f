/*
 * Builds a Rhino 3DM export options object from one optional integer version and sends it out
 * wrapped as ModelExportOptions. The static definitions reach the base component through Inputs
 * and Outputs. VariableParameterMaintenance fills the Version input with named choices from the
 * running Rhino version down to 2. SolveInstance reads the version, holds it inside that same
 * range and wraps a FileWriteOptions with it.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Rhinoceros.FileIO.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.FileIO;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.FileIO
{
    public class Component_ExportOptions3DM : ZuiComponent
    {
        /// <summary>
        /// These definitions are static, so every instance of this component shares them. The
        /// interpolated description shows the accepted range, from 2 up to the version of the
        /// running Rhino executable.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_Integer
            {
                Name = "Version",
                NickName = "V",
                Description = $"The file version. [{2}, {RhinoApp.ExeVersion}]",
                Optional = true
            })
        };

        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelExportOptions
            {
                Name = "Options",
                NickName = "O",
                Description = "The export options"
            })
        };

        /// <inheritdoc />
        public override Guid ComponentGuid { get; } = new Guid("{F875908D-AAF7-47A8-92AE-4F6458518DDE}");

        /// <inheritdoc />
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <inheritdoc />
        protected override Bitmap Icon => Resources.ExportOptions3DM_24x24;

        public Component_ExportOptions3DM()
          : base("Export Options 3DM", "EO-3DM", "Construct a 3DM export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc />
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // Version
            var idxVersion = Params.IndexOfInputParam("Version");
            // A negative index means no input is named Version, so the block is skipped instead of
            // indexing the input list at -1.
            if (idxVersion >= 0)
            {
                if (Params.Input[idxVersion] is Param_Integer paramVersion)
                {
                    // Clearing first means each maintenance call rebuilds the list rather than
                    // adding to it.
                    paramVersion.ClearNamedValues();
                    // Entries run newest first. If the executable version were 8, this adds seven
                    // entries, Rhino 8 down to Rhino 2.
                    for (int i = RhinoApp.ExeVersion; i >= 2; i--)
                        paramVersion.AddNamedValue($"Rhino {i}", i);
                }
            }
        }

        /// <inheritdoc />
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A failed read ends the solve with no output. A null version becomes the running
            // version. Any other value is clamped to [2, ExeVersion]: with ExeVersion 8, an input
            // of 12 gives 8, an input of 0 gives 2, and 5 stays 5.
            if (!TryGetData(DA, "Version", out int? version)) return;

            // Check inputs
            var options = new FileWriteOptions
            {
                FileVersion = Math.Max(2, Math.Min(version ?? RhinoApp.ExeVersion, RhinoApp.ExeVersion))
            };

            // Spawn data
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
