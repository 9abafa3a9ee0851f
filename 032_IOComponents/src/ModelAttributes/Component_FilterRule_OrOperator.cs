/*
 * Joins two incoming filter rules into one that is true when either rule is true. SolveInstance
 * reads both predicates and returns without output if either is missing. Otherwise it publishes a
 * new GH_Predicate whose delegate calls the two captured rules and whose description nests both
 * original descriptions.
 */
using System;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Expressions;
using Wildlife.Expressions;
using Rhino.Geometry;
using IOComponents.Attributes;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
    #region class ZuiComponent

    public class Component_FilterRule_OrOperator : ZuiComponent
    {

        #region properties

        /// <summary>
        /// Determines where the component will be exposed in the panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{488c5ae8-f802-4994-b1d1-31a467a77399}");

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_OrOperator_24x24;

        #endregion
        #region construction

        public Component_FilterRule_OrOperator() : base("Conditional Or Rule", "Or", "Join two rules together using a conditional logical OR operator.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        #endregion

        #region parameters

        /// <summary>
        /// Both rules are needed for a result, and their order matters because Rule 1 is evaluated
        /// first.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_Predicate()
                {
                    Name  = "Rule 1",
                    NickName = "R1",
                    Description = "The first filtering rule",
                },
                ZuiComponent.ParamRelevance.Binding
            ),
            new ZuiComponent.ParamDefinition(
                new Param_Predicate()
                {
                    Name  = "Rule 2",
                    NickName = "R2",
                    Description = "The second filtering rule",
                },
                ZuiComponent.ParamRelevance.Binding
            ),
        };

        /// <summary>
        /// Single output carrying the combined rule, filled by position from SolveInstance.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_Predicate()
                {
                    Name  = "Rule",
                    NickName = "R",
                    Description = "The combined rule is True if either Rule 1 or Rule 2 evaluates to True",
                },
                ZuiComponent.ParamRelevance.Binding
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        #endregion

        #region methods

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The counter steps through inputs, so Rule 1 is read before Rule 2, each by its
            // parameter name.
            var i = 0;
            if (!TryGetData<GH_Predicate>(DA, inputs[i++].Param.Name, out var rule1)) { return; }
            if (!TryGetData<GH_Predicate>(DA, inputs[i++].Param.Name, out var rule2)) { return; }

            // A single rule cannot be combined, so a null on either side leaves the output unset.
            if (rule1 == null || rule2 == null) { return; }

            i = 0;
            // The || operator short-circuits: when rule1 returns true for an object, rule2 is not
            // called for it. Each side's description is wrapped in brackets, so joining "x > 5"
            // and "x < 2" gives "(x > 5) | (x < 2)". The brackets keep nested combinations
            // readable.
            TrySetData(DA, outputs[i++].Param.Name,
                () => new GH_Predicate(x => rule1.Value(x) || rule2.Value(x), "(" + rule1.Description + ") | (" + rule2.Description + ")")
            );
        }
        #endregion
    }
    #endregion
}
