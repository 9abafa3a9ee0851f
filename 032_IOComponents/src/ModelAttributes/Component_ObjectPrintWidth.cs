/*
 * Merges an object print width attribute from a packed value and separate overrides, and exposes
 * the merged attribute, its source and its width. SolveInstance reads the packed Print Width input
 * and uses it, or a fresh Attributes, as the base. The Source and Width inputs overwrite those
 * fields only when they carry data. If the merged source is not a defined ObjectPlotWeightSource,
 * a warning is raised and nothing is output. Reads and writes walk the static parameter arrays by
 * index, so the array order matters.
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
    public class Component_ObjectPrintWidth : ZuiComponent
    {
        /// <summary>
        /// Icon bitmap loaded once and shared across instances.
        /// </summary>
        static readonly Bitmap _icon24x24 = UIUtility.LoadSVG("DraftingPrintWidthAttribute");

        /// <summary>
        /// Read by index: 0 is the packed width, 1 the source and 2 the model line weight. The
        /// Source help text takes its numbers from the enum through (int) casts.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingLineWeight()
            {
                Name = "Print Width",
                NickName = "Pw",
                Description = "Object Print Width",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Print Width Source:\r\n{(int)ObjectPlotWeightSource.PlotWeightFromLayer:D}) By Layer\r\n{(int)ObjectPlotWeightSource.PlotWeightFromObject:D}) By Object\r\n{(int)ObjectPlotWeightSource.PlotWeightFromParent:D}) By Parent",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLineWeight()
            {
                Name = "Width",
                NickName = "W",
                Description = "Print Width",
                Optional = true
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Matches the input order, so each output slot lines up with the TrySetData sequence.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ObjectDraftingLineWeight()
            {
                Name = "Print Width",
                NickName = "Pw",
                Description = "Object Print Width",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Source",
                NickName = "S",
                Description = $"Print Width Source:\r\n{(int)ObjectPlotWeightSource.PlotWeightFromLayer:D}) By Layer\r\n{(int)ObjectPlotWeightSource.PlotWeightFromObject:D}) By Object\r\n{(int)ObjectPlotWeightSource.PlotWeightFromParent:D}) By Parent",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLineWeight()
            {
                Name = "Width",
                NickName = "W",
                Description = "Print Width",
            }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Must stay constant because saved definitions use it to restore this component type.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{52a53903-46bf-42c2-818f-c23344fc53c5}");

        protected override Bitmap Icon => _icon24x24;

        public Component_ObjectPrintWidth() : base("Print Width", "Print Width", "Object print width attributes", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingAttributes) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            GH_ObjectDraftingLineWeight value_attributes;
            // Only a failed read of the packed attribute stops the solve before merging.
            if (!TryGetData(DA, inputs[index++].Param.Name, out value_attributes)) return;
            ObjectPlotWeightSource? value_source;
            // The integer Source input is received as the nullable enum; null leaves the base
            // source untouched.
            TryGetData(DA, inputs[index++].Param.Name, out value_source);
            GH_ModelLineWeight value_lineWeight;
            TryGetData(DA, inputs[index++].Param.Name, out value_lineWeight);

            // A default Attributes lets the Source and Width inputs build a value without a packed
            // input.
            var attributes = value_attributes?.ToAttributes() ?? new GH_ObjectDraftingLineWeight.Attributes();

            // Done after taking the base, so explicit inputs take precedence over the packed
            // fields.
            if (value_source != null)
            {
                attributes.Source = value_source.Value;
            }

            if (value_lineWeight != null)
            {
                // The unwrapped line weight from the GH_ModelLineWeight is assigned, not the
                // wrapper.
                attributes.Value = value_lineWeight.Value;
            }

            // This check covers the merged result, so it also catches an undefined source inside
            // the packed attribute. An integer outside the enum's members yields a warning and no
            // outputs.
            if (!Enum.IsDefined(typeof(ObjectPlotWeightSource), attributes.Source))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{attributes.Source}' is not a valid print width source value");
                return;
            }

            // Reset to write outputs in the array's order.
            index = 0;
            // ToGoo packs the merged fields back into one value for the first output.
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Source);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Value);
        }
    }
}
