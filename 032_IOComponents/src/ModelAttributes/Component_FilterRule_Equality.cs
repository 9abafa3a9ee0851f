/*
 * Creates a pair of rules that test whether a value equals, or does not equal, a given object.
 * Both rules capture the same comparer and value.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Special;

namespace IOComponents.ModelAttributes
{
    public class Component_FilterRule_Equality : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition(new Param_GenericObject()
            {
                Name = "Value",
                NickName = "V",
                Description = "The value to compare",
                Optional = true
            }, ParamRelevance.Binding)
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition(new Param_Predicate()
                {
                    Name = "Equal",
                    NickName = "=",
                    Description = "A filtering rule which returns True if one object is equal to another"
                }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Predicate()
                {
                    Name = "Unequal",
                    NickName = "≠",
                    Description = "A filtering rule which returns True if one object is not equal to another"
                }, ParamRelevance.Primary)
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{2ec65d2f-c274-4ea9-a2a3-cb20e77b533f}");
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_Equality_24x24;

        public Component_FilterRule_Equality()
          : base("Equality Rule", "Equal To", "Create a filtering rule to determine if one object is equal to another", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// A failed read or a null value returns early, leaving both outputs unset.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out IGH_Goo value))
                return;

            if (value is null)
                return;

            // Equality is decided by GooEqualityComparer, and the same instance is shared by both
            // rules.
            var comparer = new GooEqualityComparer();
            index = 0;
            // The description uses the value's string form; a value of 5 gives "x = 5" here and "x
            // ≠ 5" for the negated rule below.
            TrySetData(DA, outputs[index++].Param.Name, () => new GH_Predicate(x => comparer.Equals(x, value), string.Format("x = {0}", value)));
            TrySetData(DA, outputs[index++].Param.Name, () => new GH_Predicate(x => !comparer.Equals(x, value), string.Format("x ≠ {0}", value)));
        }
    }
}
