/*
 * Creates a filter rule that tests whether an object's text form matches a regular expression,
 * with optional case-insensitive matching. SolveInstance reads the pattern and the case flag. It
 * then publishes a GH_Predicate whose delegate converts each tested object to a string, chooses
 * Regex options from that text and runs the match. The pattern and flag are captured when the rule
 * is built, so later evaluations use the values from that solve.
 */
using System;
using System.Text.RegularExpressions;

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
using System.Linq;

namespace IOComponents.ModelAttributes
{
    #region class ZuiComponent

    public class Component_FilterRule_RegEx : ZuiComponent
    {

        #region properties

        /// <summary>
        /// Determines where the component will be exposed in the panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{8f209ecb-f743-4e21-813f-17f8705dd8f1}");

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon => Grasshopper.My.Resources.Res_ObjectIcons.FilterRules_RegEx_24x24;

        #endregion
        #region construction

        public Component_FilterRule_RegEx() : base("RegEx Match Rule", "RegEx", "Create a filtering rule using regular expressions (RegEx) to check if an input string matches the given pattern.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }
        #endregion

        #region parameters

        /// <summary>
        /// Case defaults to true, and SolveInstance also treats a null flag as true.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_String
                {
                    Name = "Pattern",
                    NickName = "P",
                    Description = "The regular expression pattern",
                    Optional = true,
                },
                ZuiComponent.ParamRelevance.Binding
            ),
            new ZuiComponent.ParamDefinition(
                new Param_Boolean
                {
                    Name = "Case",
                    NickName = "C",
                    Description = "Compare using case-sensitive matching",
                    Optional = true,
                }.SetDefaultValue(true),
                ZuiComponent.ParamRelevance.Primary
             ),
        };

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        private static readonly ZuiComponent.ParamDefinition[] outputs =
        {
            new ZuiComponent.ParamDefinition(
                new Param_Predicate
                {
                    Name  = "Rule",
                    NickName = "R",
                    Description = "A filtering rule which returns True if a piece of text matches the regular expression (RegEx) pattern",
                },
                ZuiComponent.ParamRelevance.Binding
            ),
        };

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        #endregion

        #region methods

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var i = 0;
            // Inputs are read by name in array order: the pattern first, then the case flag.
            if (!TryGetData(DA, inputs[i++].Param.Name, out string pattern)) { return; }
            if (!TryGetData(DA, inputs[i++].Param.Name, out bool? caseMatching)) { return; }

            // An empty pattern yields no rule, so the output stays unset.
            if (pattern == null || string.IsNullOrEmpty(pattern)) { return; }
            caseMatching ??= true;

            // When matching ignores case, the text is upper-cased, and
            // IgnoreCase is also set further down.
            var lowerCasePattern = pattern;

            i = 0;
            TrySetData(DA, outputs[i++].Param.Name,
                () => new GH_Predicate(x =>
                {
                    // Objects that cannot be converted to text never match; GH_Conversion.Both
                    // allows both primary and secondary conversions.
                    if (!GH_Convert.ToString(x, out var text, GH_Conversion.Both)) { return false; }
                    if (!caseMatching.Value) text = text.ToUpperInvariant();

                    var options = RegexOptions.CultureInvariant;
                    // Options are chosen for each tested text. Text containing Environment.NewLine
                    // gets Multiline, so ^ and $ match at every line. Other text gets Singleline,
                    // so . also matches newline characters. For example, "a" + Environment.NewLine
                    // + "b" uses Multiline, while "ab" uses Singleline.
                    if (text.Contains(Environment.NewLine)) options |= RegexOptions.Multiline;
                    else options |= RegexOptions.Singleline;

                    if (!caseMatching.Value) options |= RegexOptions.IgnoreCase;

                    // A new Regex is built on every evaluation, so the pattern is parsed once for
                    // each tested object.
                    var regEx = new Regex($"{lowerCasePattern}", options);

                    // Take the pattern "abc" with Case false: the text "xAbCx" is upper-cased to
                    // "XABCX" and matches because IgnoreCase is set. With Case true, "xAbCx" does
                    // not match.
                    return regEx.IsMatch($"{text}");

                }, $"x matches RegEx pattern")
            );
        }
        #endregion
    }
    #endregion
}
