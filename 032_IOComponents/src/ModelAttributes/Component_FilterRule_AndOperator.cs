/*
 * Combines two filtering rules into one rule that is true only when both are true. The rule's
 * description joins both input descriptions.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace IOComponents.ModelAttributes
{
    public class Component_FilterRule_AndOperator : ZuiComponent
    {
        /// <summary>
        /// Both inputs are read by index in this order, so Rule 1 is always the left operand.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition(new Param_Predicate()
            {
                Name = "Rule 1",
                NickName = "R1",
                Description = "The first filtering rule"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Predicate()
            {
                Name = "Rule 2",
                NickName = "R2",
                Description = "The second filtering rule"
            }, ParamRelevance.Binding)
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition(new Param_Predicate()
                {
                    Name = "Rule",
                    NickName = "R",
                    Description = "The combined rule is True if both Rule 1 and Rule 2 evaluates to True"
                }, ParamRelevance.Binding)
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{7f3681b2-84bb-4da1-ba7a-c19bce165595}");
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_AndOperator_24x24;

        public Component_FilterRule_AndOperator()
          : base("Conditional And Rule", "And", "Join two rules together using a conditional logical AND operator", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// If either rule is missing or null, the solve returns and no combined rule is output.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_Predicate rule1))
                return;

            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_Predicate rule2))
                return;

            if (rule1 is null || rule2 is null)
                return;

            index = 0;
            // The lambda keeps both input rules. Because && short-circuits, rule2 is not evaluated
            // for a value that rule1 rejects. For descriptions "x = 3" and "x contains \"a\"", the
            // result is "(x = 3) & (x contains \"a\")".
            TrySetData(DA, outputs[index++].Param.Name, () => new GH_Predicate(x => rule1.Value(x) && rule2.Value(x), "(" + rule1.Description + ") & (" + rule2.Description + ")"));
        }
    }
}
