/*
 * Reads an object print width attribute or builds a new one, then splits it into its parts.
 * SolveInstance takes the print width value from the first input. If a source or a width is also
 * supplied, it swaps that value for a new one built from them. It then writes the whole value, its
 * source and its width to three outputs. VariableParameterMaintenance gives the Source integer
 * input named choices for the plot weight source members.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Objects
{
    public class Component_ObjectPrintWidth : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these entries by a running index, so the order Print Width, Source,
        /// Width must be kept. The Source description lists each plot weight source with its
        /// decimal value.
        /// </summary>
        private static readonly ParamDefinition[] inputs = {
            new ParamDefinition(new Param_ObjectDraftingLineWidth {Name = "Print Width", NickName = "Pw", Description = "Object Print Width", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer {Name = "Source", NickName = "S", Description = "Print Width Source:\r\n" + $"{ObjectPlotWeightSource.ByLayer:D}) By Layer\r\n" + $"{ObjectPlotWeightSource.ByObject:D}) By Object\r\n" + $"{ObjectPlotWeightSource.ByParent:D}) By Parent", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLineWidth {Name = "Width", NickName = "W", Description = "Print Width", Optional = true}, ParamRelevance.Primary)
        };

        /// <summary>
        /// Outputs are written in this order, matching the inputs one to one.
        /// </summary>
        private static readonly ParamDefinition[] outputs = {
            new ParamDefinition(new Param_ObjectDraftingLineWidth {Name = "Print Width", NickName = "Pw", Description = "Object Print Width"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer {Name = "Source", NickName = "S", Description = "Print Width Source:\r\n" + $"{ObjectPlotWeightSource.ByLayer:D}) By Layer\r\n" + $"{ObjectPlotWeightSource.ByObject:D}) By Object\r\n" + $"{ObjectPlotWeightSource.ByParent:D}) By Parent"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelLineWidth {Name = "Width", NickName = "W", Description = "Print Width"}, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{52a53903-46bf-42c2-818f-c23344fc53c5}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("DraftingPrintWidthAttribute");

        public Component_ObjectPrintWidth() : base("Print Width", "Print Width", "Object print width attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectDraftingAttributes)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();
            // The parameter is found by name, so a renamed Source input would get no named values.
            var source = Params.IndexOfInputParam("Source");
            if (source >= 0)
                if (Params.Input[source] is Param_Integer integer)
                {
                    // Clearing first keeps repeated maintenance runs from adding the same three
                    // names again.
                    integer.ClearNamedValues();
                    integer.AddNamedValue("By Layer", (int) ObjectPlotWeightSource.ByLayer);
                    integer.AddNamedValue("By Object", (int) ObjectPlotWeightSource.ByObject);
                    integer.AddNamedValue("By Parent", (int) ObjectPlotWeightSource.ByParent);
                }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // If TryGetData reports false for the base print width input, the solve stops with no
            // outputs set.
            if (!TryGetData(DA, inputs[i++].Param.Name, out ObjectDraftingLineWidth draftingLineWeight))
                return;

            TryGetData<ObjectPlotWeightSource>(DA, inputs[i++].Param.Name, out var source);
            TryGetData<ModelLineWidth>(DA, inputs[i++].Param.Name, out var width);

            #region Argument checking

            // Enum.IsDefined rejects integers outside the plot weight source members before they
            // reach a new value.
            if (source.HasValue && !Enum.IsDefined(typeof(ObjectPlotWeightSource), source.Value))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                    $"'{source}' is not a valid print width color source value");
                return;
            }

            // The new value replaces the incoming one instead of merging. A missing source falls
            // back to ByObject and a missing width falls back to 0.0. For example, a ByLayer
            // source with no width yields ByLayer with width 0.0.
            if (AnyHasValue(source, width))
                draftingLineWeight = new ObjectDraftingLineWidth.Value(source ?? ObjectPlotWeightSource.ByObject,
                    width?.Value ?? 0.0);

            #endregion

            // With no value to report, all three outputs are left unset.
            if (draftingLineWeight != null)
            {
                int o = 0;
                // The outputs are filled in the order they were declared, each from a lambda that
                // reads the matching property.
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLineWeight);
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLineWeight.Source);
                TrySetData(DA, outputs[o++].Param.Name, () => draftingLineWeight.Width);
            }
        }
    }
}
