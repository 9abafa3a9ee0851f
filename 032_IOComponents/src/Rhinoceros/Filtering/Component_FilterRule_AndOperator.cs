/*
 * Builds a filter that passes an object only when both input filters pass it. SolveInstance reads
 * the two predicate inputs by parameter name and stops without output if either read fails or
 * gives null. Otherwise it publishes a new predicate that captures both inputs and short-circuits,
 * so the second is invoked only when the first returns true. Its description joins the two input
 * descriptions: descriptions "a" and "b" become "(a) & (b)".
 */
using Grasshopper.Kernel;
using System;
using System.Drawing;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_AndOperator : ZuiComponent
  {
    /// <summary>
    /// Static definitions are shared by every instance of the component, and their order is the
    /// order in which SolveInstance reads them.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Filter A",
        NickName = "A",
        Description = "The first filter"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Filter B",
        NickName = "A",
        Description = "The second filter"
      }, ParamRelevance.Binding)
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Filter",
        NickName = "F",
        Description = "A combined filter that determine if Filter A and Filter B pass"
      }, ParamRelevance.Binding)
    };

    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{7f3681b2-84bb-4da1-ba7a-c19bce165595}");

    protected override Bitmap Icon => Properties.Resources.FilterRules_AndOperator_24x24;

    public Component_FilterRule_AndOperator() : base("Logical And Filter", "And", "Combine two filters together using a logical AND operator", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      // The running index walks the inputs array in order, so these reads must stay in the same
      // order as the definitions above.
      if (!TryGetData(DA, inputs[index++].Param.Name, out Types.GH_Predicate rule1)) { return; }
      if (!TryGetData(DA, inputs[index++].Param.Name, out Types.GH_Predicate rule2)) { return; }

      // A successful read can still give null. Returning here leaves the output empty rather than
      // building a predicate over a missing rule.
      if (rule1 is null || rule2 is null)
        return;

      index = 0;
      // The lambda captures rule1 and rule2, so every later evaluation of the output uses the two
      // predicates read in this solve.
      TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((o) => rule1.Invoke(o) && rule2.Invoke(o), "(" + rule1.Description + ") & (" + rule2.Description + ")"));
    }
  }
}
