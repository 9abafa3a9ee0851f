/*
 * Builds a Grasshopper component that outputs a predicate, which tests whether a named attribute
 * of each value matches a text pattern. The pattern is applied in one of three modes picked from
 * the context menu: exact equality, wildcards or regular expressions. The mode is saved and loaded
 * under "MatchTextMode", shown as the component message before each solve, and each change records
 * an undo step and expires the solution. SolveInstance reads the key, pattern, case flag and
 * culture, then captures them in a lambda. The lambda looks up the attribute on each tested object
 * only when the filter is applied, not when it is built.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using GH_IO.Serialization;
using IOComponents.Properties;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Param_ModelAttributeKey = Grasshopper.Rhinoceros.Params.Param_ModelAttributeKey;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_TextMatch : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{8f209ecb-f743-4e21-813f-17f8705dd8f1}");

    protected override Bitmap Icon => Resources.FilterRules_RegEx_24x24;

    /// <summary>
    /// SolveInstance reads these by position through inputs[i++], so reordering this array changes
    /// which value each read gets. Pattern defaults to "*", and Case defaults to true, so matching
    /// is case-sensitive unless Case is set to false.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_ModelAttributeKey() { Name = "Key", NickName = "K", Description = "The key to use as a filtering criteria", BaseProperty = "UserText" }),
        new ParamDefinition(new Param_String() { Name = "Pattern", NickName = "P", Description = "The text pattern to match" }.SetDefaultValue("*")),
        new ParamDefinition(
          new Param_Boolean() { Name = "Case", NickName = "C", Description = "Compare using case-sensitive matching", Optional = true }.SetDefaultValue(true),
          ParamRelevance.Primary),
        new ParamDefinition(
          new Param_Culture() { Name = "Culture", NickName = "Cu", Description = "Culture to use for string comparison", Optional = true }.SetDefaultValue(System.Globalization.CultureInfo.InvariantCulture),
          ParamRelevance.Primary)
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]{
      new ParamDefinition(new Param_Predicate(){
        Name = "Filter",
        NickName = "F",
        Description = "A filter that determine if a text matches a pattern"
      })
    };

    /// <summary>
    /// Saved files store the numeric value (Equals 0, Wildcards 1, RegEx 2), so inserting or
    /// reordering members changes how existing files load.
    /// </summary>
    enum MatchTextMode
    {
      Equals,
      Wildcards,
      RegEx
    }

    public override bool Read(GH_IReader reader)
    {
      var mode = 0;
      reader.TryGetInt32("MatchTextMode", ref mode);
      // The stored integer is cast without a range check; a value outside the enum matches no case
      // in SolveInstance, so no filter is output.
      Mode = (MatchTextMode)mode;

      // Mode is restored before the base class reads the rest of the component state.
      return base.Read(reader);
    }

    public override bool Write(GH_IWriter writer)
    {
      writer.SetInt32("MatchTextMode", (int)Mode);
      return base.Write(writer);
    }

    /// <summary>
    /// New components start in Wildcards mode; a loaded component gets its saved mode in Read.
    /// </summary>
    MatchTextMode Mode { get; set; } = MatchTextMode.Wildcards;

    public Component_FilterRule_TextMatch()
      : base("Match Text Filter", "Match", "Create a filter that determines if a text value matches a pattern.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {

    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);

      Menu_AppendSeparator(menu);
      // The last argument puts a check mark on the item for the active mode.
      Menu_AppendItem(menu, "Equals", EqualsClick, null, enabled: true, Mode == MatchTextMode.Equals)
        .ToolTipText = "When selected, this component will match the key against a text pattern for equality.";
      Menu_AppendItem(menu, "Wildcard characters", WildcardsClick, null, enabled: true, Mode == MatchTextMode.Wildcards)
        .ToolTipText = "When selected, this component will match the key against a wild card character or text pattern.";
      Menu_AppendItem(menu, "Regular Expression", RegExClick, null, enabled: true, Mode == MatchTextMode.RegEx)
        .ToolTipText = "When selected, this component will use regular expressions (RegEx) to match the key against the text pattern.";
    }

    void EqualsClick(object sender, EventArgs e)
    {
      // Returning early avoids an undo entry and a re-solve when the chosen mode is already
      // active.
      if (Mode == MatchTextMode.Equals)
        return;

      RecordUndoEvent("Match Text Mode Changed");
      Mode = MatchTextMode.Equals;
      // Expiring the solution rebuilds the predicate so the new mode takes effect.
      ExpireSolution(true);
    }

    void WildcardsClick(object sender, EventArgs e)
    {
      if (Mode == MatchTextMode.Wildcards)
        return;

      RecordUndoEvent("Match Text Mode Changed");
      Mode = MatchTextMode.Wildcards;
      ExpireSolution(true);
    }

    void RegExClick(object sender, EventArgs e)
    {
      if (Mode == MatchTextMode.RegEx)
        return;

      RecordUndoEvent("Match Text Mode Changed");
      Mode = MatchTextMode.RegEx;
      ExpireSolution(true);
    }

    protected override void BeforeSolveInstance()
    {
      base.BeforeSolveInstance();

      Message = Mode.ToString();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      GH_String key;
      // Each read advances i: Key is index 0, Pattern 1, Case 2 and Culture 3; if any read fails,
      // no output is set.
      if (!TryGetData<GH_String>(DA, inputs[i++].Param.Name, out key))
        return;

      string pattern;
      if (!TryGetData(DA, inputs[i++].Param.Name, out pattern))
        return;

      bool? _case = null;
      if (!TryGetData(DA, inputs[i++].Param.Name, out _case))
        return;

      GH_Culture culture;
      if (!TryGetData(DA, inputs[i++].Param.Name, out culture))
        return;

      if (pattern == null)
        return;

      // A null pattern or a blank key leaves the output unset instead of producing a filter.
      if (string.IsNullOrWhiteSpace(key?.Value))
        return;

      // When no culture is given, the invariant culture is used. ignoreCase is true only for an
      // explicit false; a null Case stays case-sensitive.
      var cultureInfo = culture?.Value ?? System.Globalization.CultureInfo.InvariantCulture;
      var ignoreCase = _case == false;

      int o = 0;
      switch (Mode)
      {
        case MatchTextMode.Equals:

          // The predicate closes over key, pattern, ignoreCase and cultureInfo and is evaluated
          // once for each tested object x.
          TrySetData(DA, outputs[o++].Param.Name, () => new GH_Predicate((x) =>
          {
            object propertyValue;
            // A failed lookup only adds a warning to whichever component is solving at evaluation
            // time, and evaluation continues with whatever propertyValue holds.
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out propertyValue, false))
            {
              SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                string.Format("'{0}' is not defined on '{1}'", key?.Value, x));
            }

            // A multi-valued attribute matches if any element matches, so an empty sequence gives
            // false.
            var enumerable = propertyValue as IEnumerable<string>;
            if (enumerable != null)
              return enumerable.Any(item => GH_PatternMatching.Equals(item, pattern, ignoreCase, cultureInfo));

            string valueString;
            // Values that can't be converted to text never match.
            if (!GH_Convert.ToString(propertyValue, out valueString, GH_Conversion.Both))
              return false;

            return GH_PatternMatching.Equals(valueString, pattern, ignoreCase, cultureInfo);
          }, PredicateDescription(key, pattern, "Equals")));

          break;

        case MatchTextMode.Wildcards:

          // Same flow as the Equals case, but each value is tested with MatchWildcards.
          TrySetData(DA, outputs[o++].Param.Name, () => new GH_Predicate((x) =>
          {
            object propertyValue;
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out propertyValue, false))
            {
              SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                string.Format("'{0}' is not defined on '{1}'", key?.Value, x));
            }

            var enumerable = propertyValue as IEnumerable<string>;
            if (enumerable != null)
              return enumerable.Any(item => GH_PatternMatching.MatchWildcards(item, pattern, ignoreCase, cultureInfo));

            string valueString;
            if (!GH_Convert.ToString(propertyValue, out valueString, GH_Conversion.Both))
              return false;

            return GH_PatternMatching.MatchWildcards(valueString, pattern, ignoreCase, cultureInfo);
          }, PredicateDescription(key, pattern, "Wildcards")));

          break;

        case MatchTextMode.RegEx:

          // Same flow again, with MatchRegex; only the warning text differs.
          TrySetData(DA, outputs[o++].Param.Name, () => new GH_Predicate((x) =>
          {
            object propertyValue;
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out propertyValue, false))
            {
              SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,
                string.Format("'{0}' attribute is not defined on '{1}'", key?.Value, x));
            }

            var enumerable = propertyValue as IEnumerable<string>;
            if (enumerable != null)
              return enumerable.Any(item => GH_PatternMatching.MatchRegex(item, pattern, ignoreCase, cultureInfo));

            string valueString;
            if (!GH_Convert.ToString(propertyValue, out valueString, GH_Conversion.Both))
              return false;

            return GH_PatternMatching.MatchRegex(valueString, pattern, ignoreCase, cultureInfo);
          }, PredicateDescription(key, pattern, "RegEx")));

          break;
      }
    }

    /// <summary>
    /// For key "Layer" and operator "Equals", this gives "{0}.Layer.Equals(...)" with the formatted
    /// pattern inside the parentheses; the doubled braces keep a literal {0} in the text.
    /// </summary>
    static string PredicateDescription(GH_String key, string pattern, string _operator)
    {
      var patternString = GH_Predicate.FormatValue(pattern);
      return $@"{{0}}.{key?.Value}.{_operator}({patternString})";
    }
  }
}
