/*
 * Builds two predicates that compare the value stored under a key on each object with a fixed
 * Value input. One passes when the stored value is strictly less and the other when it is less or
 * equal. Both use the same lookup, warning and StructuralObjectComparer path and differ only in
 * the test applied to the comparison result.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Filtering
{
    public class Component_FilterRule_SmallerThan : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{335e597f-cf4e-40f6-8734-17896ea42a9f}");
        protected override Bitmap Icon => Resources.FilterRules_SmallerThan_24x24;

        public Component_FilterRule_SmallerThan()
            : base("Less Than Filter", "Less", "Create a filter that determines if a value is less than another", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // 1.1. Declare placeholder variables and assign initial invalid data.
            //      This way, if the input parameters fail to supply valid data, we know when to abort.
            int i = 0;
            // Inputs are read by position, key first and then value. A missing value or a blank
            // key ends the solve with no outputs.
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_String key)) return;
            if (!TryGetData(DA, inputs[i++].Param.Name, out IGH_Goo other)) return;

            // 1.2 Prepare data
            if (other == null) return;
            if (string.IsNullOrWhiteSpace(key?.Value)) return;

            // 2. Declare predicates.
            i = 0;
            TrySetData(DA, outputs[i++].Param.Name, () => new GH_Predicate(x =>
            {
                // If the object does not define the key, a warning goes to the component currently
                // being solved, if there is one. The comparison still runs with whatever value the
                // lookup returned.
                if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object value, false))
                    GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");
                // A stored value that is Grasshopper goo is compared with the Value input as it
                // is. Any other stored value is compared with the input unwrapped through
                // ScriptVariable. For example, a plain stored -3 is compared with the number
                // inside GH_Number(0), and a negative result makes this predicate pass.
                var compareRhs = value is IGH_Goo ? other : other.ScriptVariable();
                var compareResult = StructuralObjectComparer.Instance.Compare(value, compareRhs);
                return compareResult < 0;
            }, PredicateDescription(key, other, "<")));
            
            TrySetData(DA, outputs[i++].Param.Name, () => new GH_Predicate(x =>
            {
                if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object value, false))
                    GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");
                var compareRhs = value is IGH_Goo ? other : other.ScriptVariable();
                var compareResult = StructuralObjectComparer.Instance.Compare(value, compareRhs);
                // Equal values compare to zero, so when the stored value equals the input only
                // this predicate passes.
                return compareResult <= 0;
            }, PredicateDescription(key, other, "≤")));
        }

        /// <summary>
        /// Gives text such as "{0}.Height &lt; 0", with the value formatted by
        /// GH_Predicate.FormatValue. A blank key or a null value gives an empty description.
        /// </summary>
        private string PredicateDescription(GH_String key, IGH_Goo value, string _operator)
        {
            if (string.IsNullOrWhiteSpace(key?.Value)) return string.Empty;
            if (value == null) return string.Empty;
            var valueText = GH_Predicate.FormatValue(value);
            return "{0}." + $"{key?.Value} {_operator} {valueText}";
        }

        /// <summary>
        /// Value defaults to the number 0, so an unconnected Value input compares against zero.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelAttributeKey { Name = "Key",  NickName = "K",  Description = "The key to use as a filtering criteria", BaseProperty = "UserText" }),
            new ParamDefinition(new Param_GenericObject { Name = "Value", NickName = "V", Description = "The value to compare" }.SetDefaultValue(new GH_Number(0))),
        };
        /// <summary>
        /// Outputs are written in this order by index: strictly less first, then less or equal.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Predicate { Name = "Less Than", NickName = "<", Description = "A filter that determines if a value is less than another" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Predicate { Name = "… or Equal", NickName = "≤", Description = "A filter that determines if a value is less than or equal to another" }, ParamRelevance.Primary),
        };
    }
}
