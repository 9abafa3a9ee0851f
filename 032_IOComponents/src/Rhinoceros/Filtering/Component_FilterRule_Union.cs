/*
 * Merges a list of predicate filters into one filter that returns true when any input filter
 * returns true for a value. The input filters are tried in list order, and evaluation stops at the
 * first one that returns true. The merged filter's description joins each input's description in
 * parentheses, separated by " | ".
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using IOComponents.Properties;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_Union : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{63781bc9-6705-4a8c-8704-010655dcad76}");

    protected override Bitmap Icon => Resources.FilterRules_Union_24x24;

    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
        new ParamDefinition(new Param_Predicate() { Name = "Filters", NickName = "F", Description = "A list of filters to union.", Access = GH_ParamAccess.list }),
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]{
      new ParamDefinition(new Param_Predicate(){
        Name = "Filter",
        NickName = "F",
        Description = "A filter that returns true if at least one input filter evaluates to true."
      })
    };

    public Component_FilterRule_Union()
      : base("Union Filter", "Union", "Combine multiple filters together into a union which returns true if at least one input filter evaluates to true.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {

    }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      List<GH_Predicate> rules;
      if (!TryGetDataList(DA, inputs[i++].Param.Name, out rules))
        return;

      // An empty list leaves the output unset rather than producing a filter that always returns
      // false.
      if (rules.Count <= 0)
        return;

      int o = 0;
      // The predicate captures the rules list read in this solve, and a later filter is only
      // invoked if every earlier one returned false.
      TrySetData(DA, outputs[o++].Param.Name, () => new GH_Predicate((x) =>
      {
        foreach (var predicate in rules)
          if (predicate.Invoke(x))
            return true;

        return false;
      }, PredicateDescription(rules)));
    }

    /// <summary>
    /// For descriptions "A" and "B" this gives "(A) | (B)"; the separator is added only between
    /// items.
    /// </summary>
    string PredicateDescription(IList<GH_Predicate> rules)
    {
      if (rules.Count <= 0)
        return string.Empty;

      string text = string.Empty;
      for (int i = 0; i < rules.Count; i++)
      {
        text += $"({rules[i].Description})";
        if (i < rules.Count - 1)
          text += " | ";
      }
      return text;
    }
  }
}
