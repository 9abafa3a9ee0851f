/*
 * Combines two filter predicates into one that passes an object when either input passes. The
 * output's description joins both input descriptions. Both inputs are required, and if either is
 * missing or null the solve ends with no output.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Filtering
{
    public class Component_FilterRule_OrOperator : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{488c5ae8-f802-4994-b1d1-31a467a77399}");
        protected override Bitmap Icon => Resources.FilterRules_OrOperator_24x24;

        public Component_FilterRule_OrOperator() 
            : base("Logical Or Filter", "Or", "Combine two filters together using a logical OR operator.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // 1.1. Declare placeholder variables and assign initial invalid data.
            //      This way, if the input parameters fail to supply valid data, we know when to abort.
            int i = 0;
            // Filter A is read at index 0 and Filter B at index 1, matching the order of the
            // inputs array.
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_Predicate rule1)) return;
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_Predicate rule2)) return;

            // 1.2 Prepare data
            if (rule1 == null || rule2 == null) return;

            // 2. Declare predicates.
            i = 0;
            // The || operator short-circuits, so Filter B runs only on objects that Filter A
            // rejects. Descriptions "{0}.A > 1" and "{0}.B < 2" combine into "({0}.A > 1) | ({0}.B
            // < 2)". The parentheses keep each side grouped when a combined filter is fed into
            // another Or.
            TrySetData<GH_Predicate>(DA, outputs[i++].Param.Name, () => new GH_Predicate(x => rule1.Invoke(x) || rule2.Invoke(x), $"({rule1.Description}) | ({rule2.Description})"));
        }
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Filter A",  NickName = "A",  Description = "The first filter" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Predicate { Name = "Filter B",  NickName = "B",  Description = "The second filter" }, ParamRelevance.Binding),
        };
        /// <summary>
        /// A single output at index 0 carries the combined filter.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Filter", NickName = "F", Description = "A combined filter that determine if Filter A or Filter B pass" }, ParamRelevance.Binding),
        };
    }
}
