/*
 * Builds two text rules, contains and does-not-contain, from a search string, a case-sensitivity
 * flag and a culture. SolveInstance fills a fresh context object each run, and both output rules
 * are built from that context's methods. Each rule therefore keeps the inputs from the solve that
 * created it.
 */
using System;
using System.Globalization;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace IOComponents.ModelAttributes
{
    public class Component_FilterRule_Contains : ZuiComponent
    {
        /// <summary>
        /// Holds the inputs that the predicates capture. A new instance per solve keeps rules from
        /// earlier solves unaffected by later input changes.
        /// </summary>
        private sealed class contextForRelease
        {
            /// <summary>
            /// Null is treated the same as false, meaning case-insensitive matching.
            /// </summary>
            public bool? caseMatching;
            /// <summary>
            /// The search text, already lowercased in SolveInstance unless matching is
            /// case-sensitive.
            /// </summary>
            public string value;
            public GH_Culture culture;
            public GH_String text;
            /// <summary>
            /// Converts the tested goo to text with secondary conversion; values that cannot
            /// convert fail this test. In case-insensitive mode both sides are lowercased: with
            /// search "Wall", item "Exterior WALL" becomes "exterior wall" and contains "wall".
            /// </summary>
            internal bool IsContained(IGH_Goo x)
            {
                if (!GH_Convert.ToString(x, out string item, GH_Conversion.Secondary))
                    return false;

                if (caseMatching != true)
                    item = item.ToLower();

                return item.Contains(value, caseMatching == true, culture);
            }
            /// <summary>
            /// Inverts IsContained, so values that cannot convert to text pass this rule.
            /// </summary>
            internal bool IsNotContained(IGH_Goo x)
            {
                return !IsContained(x);
            }
            /// <summary>
            /// The description shows the original input text, not the lowercased search value.
            /// </summary>
            internal GH_Predicate CreateContainsRule()
            {
                return new GH_Predicate(new Predicate<IGH_Goo>(IsContained), string.Format("x contains \"{0}\"", text));
            }
            internal GH_Predicate CreateNotContainRule()
            {
                return new GH_Predicate(new Predicate<IGH_Goo>(IsNotContained), string.Format("x does not contain \"{0}\"", text));
            }
        }

        private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
            new ParamDefinition(new Param_String()
            {
                Name = "Value",
                NickName = "V",
                Description = "The value to compare",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Case",
                NickName = "C",
                Description = "Compare using case-sensitive matching",
                Optional = true,
            }.SetDefaultValue(false), ParamRelevance.Primary),
            new ParamDefinition(new Param_Culture()
            {
                Name = "Culture",
                NickName = "Cu",
                Description = "Culture to use for string comparison",
                Optional = true,
            }, ParamRelevance.Primary),
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
            new ParamDefinition(new Param_Predicate()
                {
                    Name = "Contains",
                    NickName = "C",
                    Description = "A filtering rule which returns True if a substring occurs within a piece of text"
                }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Predicate()
                {
                    Name = "Not Contain",
                    NickName = "N",
                    Description = "A filtering rule which returns True if a substring does not occur within a piece of text"
                }, ParamRelevance.Binding)
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        public override Guid ComponentGuid => new Guid("{e59e1368-a7c3-4a35-9f1d-8cf2cf67dc1b}");
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_Contains_24x24;

        public Component_FilterRule_Contains()
          : base("Contains Rule", "Contains", "Create a filtering rule to determine if a set of characters occurs within a text", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The three inputs are read directly into the context's fields, in the order of the inputs
        /// array.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var context = new contextForRelease();

            int index = 0;

            if (!TryGetData(DA, inputs[index++].Param.Name, out context.text))
                return;

            if (!TryGetData(DA, inputs[index++].Param.Name, out context.caseMatching))
                return;

            if (!TryGetData(DA, inputs[index++].Param.Name, out context.culture))
                return;

            // A missing or empty search string ends the solve, and neither rule is output.
            if (context.text is null || string.IsNullOrEmpty(context.text.Value))
                return;

            context.value = context.caseMatching.HasValue && context.caseMatching == true ? context.text.Value : context.text.Value.ToLower();
            // Without a culture input, the invariant culture is used for the comparison.
            context.culture = context.culture ?? new GH_Culture(CultureInfo.InvariantCulture);

            index = 0;
            // Method groups are passed as factories, so each output's rule is created from the
            // filled context.
            TrySetData(DA, outputs[index++].Param.Name, context.CreateContainsRule);
            TrySetData(DA, outputs[index++].Param.Name, context.CreateNotContainRule);
        }
    }
}
