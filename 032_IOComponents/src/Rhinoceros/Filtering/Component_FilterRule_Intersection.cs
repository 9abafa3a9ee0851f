/*
 * Combines a list of filters into one that passes an object only when every filter in the list
 * passes. SolveInstance reads the list and gives no output when it is empty. Otherwise it
 * publishes a predicate that runs the filters in list order and stops at the first one that
 * returns false. Its description joins each filter's description with " & ".
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using System;
using System.Collections.Generic;
using System.Drawing;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_Intersection : ZuiComponent
  {
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Filters",
        NickName = "F",
        Description = "A list of filters to intersect.",
        Access = GH_ParamAccess.list
      })
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Filter",
        NickName = "F",
        Description = "A filter that returns true only if all input filters evaluates to true."
      })
    };

    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{4f4fc2ac-98ac-485a-b88b-f23965e16de8}");

    protected override Bitmap Icon => Properties.Resources.FilterRules_Intersection_24x24;

    public Component_FilterRule_Intersection() : base("Intersection Filter", "Intersection", "Combine multiple filters together into an intersection which returns true only if all input filters evaluate to true.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // List access gathers all connected predicates into one list for a single solve.
      if (!TryGetDataList(DA, inputs[index++].Param.Name, out List<Types.GH_Predicate> rules)) { return; }

      // An empty list produces no output, rather than a filter that would pass everything.
      if (rules.Count <= 0)
        return;

      index = 0;
      TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
      {
        // The filters run in list order, and the loop returns at the first false. Filters after a
        // failing one are never invoked for that object.
        foreach (var rule in rules)
        {
          if (!rule.Invoke(x))
            return false;
        }
        return true;
      }, PredicateDescription(rules)));
    }

    /// <summary>
    /// Three rules with descriptions a, b and c give "(a) &amp; (b) &amp; (c)".
    /// </summary>
    string PredicateDescription(IList<Types.GH_Predicate> rules)
    {
      if (rules.Count <= 0)
        return string.Empty;

      string value = string.Empty;
      for (int i = 0; i < rules.Count; i++)
      {
        value += "(" + rules[i].Description + ")";
        // The separator goes only between entries, so a single rule "a" gives just "(a)".
        if (i < rules.Count - 1)
        {
          value += " & ";
        }
      }
      return value;
    }
  }
}
