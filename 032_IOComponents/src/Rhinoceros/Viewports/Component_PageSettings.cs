/*
 * Edits page layout settings: the optional inputs for size and units adjust an incoming settings
 * value, or a new one, and the result is read back as four outputs. SolveInstance reads the inputs
 * in the same order as the static input definitions, because each read uses the input name taken
 * from the array by a running index. If none of width, height or units is supplied, the incoming
 * settings pass through unchanged. Changing units first rescales the existing paper size, so
 * explicit width and height values are taken in the new units.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Viewports
{
    public class Component_PageSettings : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;


        public override Guid ComponentGuid => new Guid("{66d28d95-ae59-45da-b223-6f515f38c22f}");

        protected override Bitmap Icon => Resources.PageSettings_24x24;


        public Component_PageSettings() : base("Page Settings", "Page Settings", "Page Settings", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory) { }

        /// <summary>
        /// Input order matters: SolveInstance reads these by position through a running index, so
        /// reordering entries changes which name each read uses.
        /// </summary>
        static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_PageSettings
            {
                Name = "Page Settings",
                NickName = "Ps",
                Description = "The page layout settings",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Number
            {
                Name = "Width",
                NickName = "W",
                Description = "The width of the page",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Height",
                NickName = "H",
                Description = "The height of the page",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelUnitSystem
            {
                Name = "Units",
                NickName = "U",
                Description = "Units used to define the paper size.",
                Optional = true
            }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// Kept in the same order as the inputs, because SolveInstance writes outputs by position
        /// in the same way.
        /// </summary>
        static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_PageSettings
            {
                Name = "Page Settings",
                NickName = "Ps",
                Description = "The page layout settings",
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Number
            {
                Name = "Width",
                NickName = "W",
                Description = "The width of the page in the document's layout unit system"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Height",
                NickName = "H",
                Description = "The height of the page in the document's layout unit system"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelUnitSystem
            {
                Name = "Units",
                NickName = "U",
                Description = "Units used to define the paper size."
            }, ParamRelevance.Primary)
        };

        protected override ParamDefinition[] Outputs => outputs;


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            // A failed read ends the solve without setting any output.
            if (!TryGetData(DA, inputs[index++].Param.Name, out PageSettings pageSettings)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out double? width)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out double? height)) return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelUnitSystem units)) return;

            // Without any of the three edits, pageSettings is passed through as read, and it may
            // be null.
            if (AnyHasValue(width, height, units))
            {
                // Starts from the incoming settings when present, otherwise from fresh default
                // attributes, so a page can be built from size inputs alone.
                var attributes = pageSettings?.ToAttributes() ?? new PageSettings.Attributes();

                if (units is object)
                {
                    // The ratio converts the stored size into the new units, and an unset current
                    // unit counts as 1 metre per unit. For example, going from millimetres (0.001)
                    // to inches (0.0254) gives 0.0254 / 0.001 = 25.4, so a 210 wide page becomes
                    // 210 / 25.4 ≈ 8.27.
                    double unitRatio = units.MetersPerUnit / (attributes.Units?.MetersPerUnit ?? 1);

                    attributes.Units = (ModelUnitSystem.Value)units;
                    attributes.PaperWidth = attributes.PaperWidth / unitRatio;
                    attributes.PaperHeight = attributes.PaperHeight / unitRatio;
                }

                // Runs after the unit conversion, so an explicit width overrides the converted one
                // and is read in the units now set.
                if (width.HasValue)
                {
                    attributes.PaperWidth = width;
                    // Clears the paper name so the attributes no longer claim a named size that
                    // the custom dimension may not match.
                    attributes.PaperName = null;
                }

                if (height.HasValue)
                {
                    attributes.PaperHeight = height;
                    attributes.PaperName = null;
                }

                // The rebuilt settings replace the input value for every output below.
                pageSettings = attributes.ToModelData() as PageSettings;
            }

            // Restarts the index so the output names line up with the output definitions.
            index = 0;
            TrySetData(DA, outputs[index++].Param.Name, () => pageSettings);
            // The null-conditional calls give null outputs when there are no page settings at all.
            TrySetData(DA, outputs[index++].Param.Name, () => pageSettings?.PaperWidth);
            TrySetData(DA, outputs[index++].Param.Name, () => pageSettings?.PaperHeight);
            TrySetData(DA, outputs[index++].Param.Name, () => pageSettings?.Units);
        }
    }
}
