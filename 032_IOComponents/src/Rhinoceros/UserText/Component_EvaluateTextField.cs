/*
 * Evaluates field expressions in a text against the active Rhino document. It returns the
 * formatted text plus the list of individual field values. It posts a remark when the text is not
 * null but parsing or formatting fails.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino;
using Rhino.Runtime;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace IOComponents.Rhinoceros.UserText
{
    public class Component_EvaluateTextField : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_String()
            {
                Name        = "Text",
                NickName    = "T",
                Description = "The text with field expressions to evaluate"
            }, ParamRelevance.Binding),
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_String()
            {
                Name        = "Text",
                NickName    = "T",
                Description = "The formatted text expression"
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_String()
            {
                Name        = "Values",
                NickName    = "V",
                Description = "The evaluated values of the text fields",
                Access      = GH_ParamAccess.list,
            }, ParamRelevance.Binding),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{F28708ED-145F-4269-A75A-E592DC202F61}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("EvaluateTextFormula");

        public Component_EvaluateTextField() : base(
                "Evaluate Text Fields",
                "Evaluate",
                "Evaluates fields expressions of a text.",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.ContentSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;
            // If the input cannot be read, the component returns before setting either output.
            if (!TryGetData<string>(DA, inputs[index++].Param.Name, out var text))
                return;

            // Field evaluation needs a document, so without an active Rhino document both outputs
            // stay unset.
            if (Instances.ActiveRhinoDoc is not RhinoDoc doc)
                return;

            List<string> result = null;
            string format = null;
            // The non-short-circuit '|' makes both TryParse and TryFormat run on the trimmed text,
            // so result and format are filled even when the other call fails. One failure is
            // enough for the remark. Null text skips both calls and the remark.
            if (text is not null && (!TextFields.TryParse(text.Trim(), doc, out result)
                                   | !TextFields.TryFormat(text.Trim(), doc, out format)))
                AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"'{text}' does not contain any valid field expression.");

            // When the text is null or a call gave nothing back, the outputs receive null.
            TrySetData(DA, outputs[0].Param.Name, () => format);
            TrySetDataList(DA, outputs[1].Param.Name, () => result);
        }
    }
}
