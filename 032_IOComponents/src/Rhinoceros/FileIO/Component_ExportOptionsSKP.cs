/*
 * Builds a SketchUp write-options object from four optional inputs and emits it as a model export
 * options value. VariableParameterMaintenance attaches readable names to the integer Version
 * input. SolveInstance reads each input in order and converts a radian angle to degrees. It then
 * rejects version numbers the SketchUp version enum does not define and fills any unset value with
 * its default before wrapping the options for the single output.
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
    public class Component_ExportOptionsSKP : ZuiComponent
    {
        // The inputs of the component - defined once as static.
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition( new Param_Integer { Name = "Version", NickName = "V", Description = "The file version.", Optional = true }),
            new ParamDefinition((new Param_Boolean { Name = "Group Objects", NickName = "Go", Description = "Export groups.", Optional = true }).SetDefaultValue(true)),
            new ParamDefinition((new Param_Boolean { Name = "Regions As Polygons", NickName = "Rap", Description = "Export planar regions as polygons.", Optional = true }).SetDefaultValue(false)),
            new ParamDefinition((new Param_Number { Name = "Max Angle", NickName = "Ma", Description = "Maximum angle.", Optional = true, AngleParameter = true, UseDegrees = true }).SetDefaultValue(15.0))
        };
        // The outputs of the component - defined once as static.
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new IOComponents.Rhinoceros.FileIO.Params.Param_ModelExportOptions { Name = "Options", NickName = "O", Description = "The export options" })
        };
        public override Guid ComponentGuid => new Guid("{C226ED5F-2856-4F92-A90E-A836DA49BD01}");
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        protected override Bitmap Icon => Resources.ExportOptions_24x24;
        public Component_ExportOptionsSKP()
          : base("Export Options SKP", "EO-SKP", "Construct a SketchUp export options set.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        protected override ParamDefinition[] Inputs => Component_ExportOptionsSKP.inputs;
        protected override ParamDefinition[] Outputs => Component_ExportOptionsSKP.outputs;
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            // IndexOfInputParam yields a negative index when no input has that name, so the index
            // test and the type pattern skip the naming step unless a Param_Integer called Version
            // is present.
            if (Params.IndexOfInputParam("Version") is int index && index >= 0 && Params.Input[index] is Param_Integer input)
            {
                // Clearing first means a repeated maintenance call leaves one entry per version
                // instead of piling up duplicates.
                input.ClearNamedValues();
                // The values run from 14 down to 0, newest first, which is the same 0 to 14 range
                // that SolveInstance later clamps to.
                input.AddNamedValue("SketchUp 2021", 14);
                input.AddNamedValue("SketchUp 2020", 13);
                input.AddNamedValue("SketchUp 2019", 12);
                input.AddNamedValue("SketchUp 2018", 11);
                input.AddNamedValue("SketchUp 2017", 10);
                input.AddNamedValue("SketchUp 2016", 9);
                input.AddNamedValue("SketchUp 2015", 8);
                input.AddNamedValue("SketchUp 2014", 7);
                input.AddNamedValue("SketchUp 2013", 6);
                input.AddNamedValue("SketchUp 8", 5);
                input.AddNamedValue("SketchUp 7", 4);
                input.AddNamedValue("SketchUp 6", 3);
                input.AddNamedValue("SketchUp 5", 2);
                input.AddNamedValue("SketchUp 4", 1);
                input.AddNamedValue("SketchUp 3", 0);
            }
        }
        // The main function of the component.
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A false result from any TryGetData call ends the solve with no output set. A true
            // result can still leave the nullable value empty when the optional input has no data,
            // and the ?? operators below handle that case.
            if (!TryGetData<FileSkpWriteOptions.SketchUpVersion>(DA, "Version", out var version))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Group Objects", out var groupObjects))
            {
                return;
            }

            if (!TryGetData<bool>(DA, "Regions As Polygons", out var regionsAsPolygons))
            {
                return;
            }

            if (!TryGetData<double>(DA, "Max Angle", out var maxAngle))
            {
                return;
            }

            // The input is declared in degrees, but when it is an angle parameter whose UseDegrees
            // flag is off the value arrives in radians. It is converted so MaxAngle gets degrees;
            // for example 0.2618 radians becomes about 15 degrees.
            if (maxAngle.HasValue && Params.IndexOfInputParam("Max Angle") is int index && index >= 0 && Params.Input[index] is Param_Number input && input.AngleParameter && !input.UseDegrees)
            {
                maxAngle = new double?(RhinoMath.ToDegrees(maxAngle.Value));
            }

            // A number the SketchUp version enum does not define produces an error message and no
            // options at all.
            if (version.HasValue && !Enum.IsDefined(typeof(FileSkpWriteOptions.SketchUpVersion), version.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid version.");
                return;
            }
            // An empty version becomes 14, the newest named entry, and the Min/Max pair holds any
            // value within 0 to 14. The other fields fall back to the defaults the inputs declare:
            // true, false and 15 degrees.
            FileSkpWriteOptions options = new FileSkpWriteOptions
            {
                Version = (FileSkpWriteOptions.SketchUpVersion)Math.Max(0, Math.Min((int?)version ?? 14, 14)),
                GroupObjects = groupObjects ?? true,
                ExportPlanarRegionsAsPolygons = regionsAsPolygons ?? false,
                MaxAngle = maxAngle ?? 15.0
            };

            // ModelExportOptions.Cast turns the finished Rhino write options into the type that
            // the Options output parameter holds.
            TrySetData(DA, "Options", () => ModelExportOptions.Cast(options));
        }
    }
}
