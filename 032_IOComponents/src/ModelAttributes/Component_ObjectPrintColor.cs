/*
 * Merges an object print colour attribute from a packed value and separate overrides, then splits
 * it into its packed form, source and colour. SolveInstance takes the packed Print Colour input,
 * or a default Attributes, as the base. Source and Colour inputs that carry data replace the
 * matching fields. The merged source must be a defined ObjectPlotColorSource before any output is
 * set. The input and output arrays are read by position, so their order is tied to the sequence of
 * reads and writes.
 */
using System;
using System.Drawing;
using System.Reflection;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;

using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
    public class Component_ObjectPrintColor : ZuiComponent
    {
        /// <summary>
        /// Loaded once and shared by all instances through Icon.
        /// </summary>
        static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DraftingColorAttribute");

        /// <summary>
        /// Order matters: SolveInstance reads slot 0 as the packed colour, 1 as the source and 2 as
        /// the colour. The Source description lists four choices, including By Display, with
        /// numbers taken from the enum.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingColor()
            {
                Name = "Print Colour",
                NickName = "Pc",
                Description = "Object Print Colour",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Colour Source:\r\n{(int)ObjectPlotColorSource.PlotColorFromLayer:D}) By Layer\r\n{(int)ObjectPlotColorSource.PlotColorFromObject:D}) By Object\r\n{(int)ObjectPlotColorSource.PlotColorFromDisplay:D}) By Display\r\n{(int)ObjectPlotColorSource.PlotColorFromParent:D}) By Parent",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour()
            {
                Name = "Colour",
                NickName = "C",
                Description = "Colour",
                Optional = true
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Same order as the inputs, matching the three TrySetData calls.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingColor()
            {
                Name = "Print Colour",
                NickName = "Pc",
                Description = "Object Print Colour",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Colour Source:\r\n{(int)ObjectPlotColorSource.PlotColorFromLayer:D}) By Layer\r\n{(int)ObjectPlotColorSource.PlotColorFromObject:D}) By Object\r\n{(int)ObjectPlotColorSource.PlotColorFromDisplay:D}) By Display\r\n{(int)ObjectPlotColorSource.PlotColorFromParent:D}) By Parent",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour()
            {
                Name = "Colour",
                NickName = "C",
                Description = "Colour",
            }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Saved definitions find this component type by this GUID, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{bb2047a6-209d-4313-9b94-26ad886b0ec2}");

        protected override Bitmap Icon => _icon24x24;

        public Component_ObjectPrintColor() : base("Print Colour", "Print Colour", "Object print colour attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            GH_ObjectDraftingColor value_attributes;
            // A failed read of the packed attribute returns before any output is set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out value_attributes)) return;
            ObjectPlotColorSource? value_source;
            // Left null when nothing usable arrives, which skips the source override below.
            TryGetData(DA, inputs[index++].Param.Name, out value_source);
            GH_Colour value_colour;
            TryGetData(DA, inputs[index++].Param.Name, out value_colour);

            // Without a packed colour, the overrides start from a default Attributes.
            var attributes = value_attributes?.ToAttributes() ?? new GH_ObjectDraftingColor.Attributes();

            // Applied after the packed value, so this input replaces whatever source the packed
            // attribute held.
            if (value_source != null)
            {
                attributes.Source = value_source.Value;
            }

            if (value_colour != null)
            {
                // Stores the unwrapped Color from the GH_Colour, not the wrapper.
                attributes.Value = value_colour.Value;
            }

            // Checked after merging, so an undefined source is rejected from either origin. This
            // component reports the problem as an Error, then returns with all three outputs
            // unset.
            if (!Enum.IsDefined(typeof(ObjectPlotColorSource), attributes.Source))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{attributes.Source}' is not a valid color source value");
                return;
            }

            // Restart the counter so the writes follow the outputs array order.
            index = 0;
            // The packed output is rebuilt from the merged attributes, so it reflects any
            // overrides.
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Source);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Value);
        }
    }
}
