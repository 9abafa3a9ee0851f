/*
 * Outputs the Negate of one incoming filter predicate, giving a filter for the logical NOT of that
 * input. The component keeps no state of its own and reads just the one input.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Filtering
{
    public class Component_FilterRule_NotOperator : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{D7F090C3-F5C5-42FF-801B-19A4C2CD9274}");
        protected override Bitmap Icon => Resources.FilterRules_NotOperator_24x24;

        public Component_FilterRule_NotOperator()
            : base("Logical Not Filter", "Not", "Create a filter as the logical NOT of another.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // 1.1. Declare placeholder variables and assign initial invalid data.
            //      This way, if the input parameters fail to supply valid data, we know when to abort.
            int i = 0;
            // The filter is read by position at index 0. A missing or null filter ends the solve
            // and leaves the output unset.
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_Predicate rule)) return;

            // 1.2 Prepare data
            if (rule == null) return;

            // 2. Declare predicates.
            i = 0;
            // The negated predicate is built inside the factory lambda given to TrySetData, and it
            // goes to the single output at index 0. The rule it negates is the one captured from
            // the input on this solve.
            TrySetData<GH_Predicate>(DA, outputs[i++].Param.Name, () => rule.Negate());
        }
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Filter",  NickName = "F",  Description = "The filter to negate" }),
        };
        /// <summary>
        /// The description says "combined", but this output carries just the negation of one
        /// filter.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Not Filter", NickName = "N", Description = "A combined filter that determine if input Filter does not pass" }),
        };
    }
}
