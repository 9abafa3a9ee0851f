/*
 * Builds two comparison rules from one input value: one is true when a tested object compares
 * greater than it, the other when it compares greater or equal. SolveInstance reads the value and
 * creates one GooComparer that both rules share. It then publishes each GH_Predicate to its output
 * by name, in the order the outputs array lists them.
 */
using System;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Special;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Expressions;
using Wildlife.Expressions;
using Rhino.Geometry;
using IOComponents.Attributes;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
    #region class ZuiComponent

    public class Component_FilterRule_LargerThan : ZuiComponent
    {

        #region properties

        /// <summary>
        /// Determines where the component will be exposed in the panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{54241147-44f9-4019-a0a1-27a66871a867}");

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_LargerThan_24x24;

        #endregion
        #region construction

        public Component_FilterRule_LargerThan() : base("Greater Than Rule", "Greater Than", "Create a filtering rule to determine if a value is greater than another", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        #endregion

        #region parameters

        /// <summary>
        /// Holds the single generic input, so the threshold may be any goo type; whether two values
        /// can be ordered is left to GooComparer.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_GenericObject()
                {
                    Name = "Value",
                    NickName = "V",
                    Description = "The value to compare",
                    Optional = true,
                },
                ZuiComponent.ParamRelevance.Binding
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// SolveInstance fills these outputs by stepping a counter through this array, so the
        /// strict rule must stay first and the inclusive rule second.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_Predicate()
                {
                    Name  = "Greater Than",
                    NickName = ">",
                    Description = "A filtering rule which returns True if a value is greater than another",
                },
                ZuiComponent.ParamRelevance.Primary
            ),
            new ZuiComponent.ParamDefinition(
                new Param_Predicate()
                {
                    Name  = "… or Equal",
                    NickName = "≥",
                    Description = "A filtering rule which returns True if a value is greater than or equal to another",
                },
                ZuiComponent.ParamRelevance.Primary
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        #endregion

        #region methods

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The counter walks the inputs array so each TryGetData call picks up the next
            // parameter's name.
            var i = 0;

            if (!TryGetData(DA, inputs[i++].Param.Name, out IGH_Goo value)) { return; }
            // With no threshold there is nothing to compare against, so the solve stops and both
            // outputs stay unset.
            if (value is null) { return; }

            // This one comparer instance is captured by both predicates and reused on every
            // evaluation.
            var comparer = new GooComparer();

            // Reset so the same counter now walks the outputs array.
            i = 0;
            // The rule reads the sign of Compare(x, value). With a value of 5, testing 7 gives a
            // positive result and true, while testing 5 gives zero and false. The description is
            // built from the value's string form, for example "x > 5".
            TrySetData(DA, outputs[i++].Param.Name,
                () => new GH_Predicate(x => comparer.Compare(x, value) > 0, $"x > {value}")
            );
            // Same comparison with zero accepted, so testing 5 against 5 returns true here.
            TrySetData(DA, outputs[i++].Param.Name,
                () => new GH_Predicate(x => comparer.Compare(x, value) >= 0, $"x ≥ {value}")
            );
        }
        #endregion
    }
    #endregion
}
