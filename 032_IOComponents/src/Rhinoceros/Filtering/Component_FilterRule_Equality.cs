/*
 * Builds two complementary filters that compare the value stored under a key on each object with a
 * given value. SolveInstance reads the key and the value, and stops with no output when the key is
 * blank or the value is null. Both predicates fetch the keyed property by reflection and warn when
 * it is not defined. They then compare with StructuralObjectComparer, and the second negates the
 * result. The two predicates capture the same key and value, so for any object exactly one of the
 * two passes.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using System;
using System.Drawing;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_Equality : ZuiComponent
  {
    /// <summary>
    /// Value defaults to the number 0, so an unconnected input compares against zero.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelAttributeKey()
      {
        Name = "Key",
        NickName = "K",
        Description = "The key to use as a filtering criteria",
        BaseProperty = "UserText"
      }),
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_GenericObject()
      {
        Name = "Value",
        NickName = "V",
        Description = "The value to compare",
      }.SetDefaultValue(new GH_Number(0)))
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Equal",
        NickName = "=",
        Description = "A filter that determine if one object is equal to another",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Predicate()
      {
        Name = "Unequal",
        NickName = "≠",
        Description = "A filter that determine if one object is not equal to another",
      }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{2ec65d2f-c274-4ea9-a2a3-cb20e77b533f}");

    protected override Bitmap Icon => Properties.Resources.FilterRules_Equality_24x24;

    public Component_FilterRule_Equality() : base("Equality Filter", "Equals", "Create a filter that determines if a value is equal to another", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      if (!TryGetData(DA, inputs[index++].Param.Name, out GH_String key)) { return; }
      // IGH_Goo keeps the value in its wrapped form; it is unwrapped per object inside the
      // predicates.
      if (!TryGetData(DA, inputs[index++].Param.Name, out IGH_Goo other)) { return; }

      if (string.IsNullOrWhiteSpace(key?.Value))
        return;

      if (other is null)
        return;

      index = 0;
      TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
      {
        if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object obj, false))
          GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");
        // If the property value is itself wrapped goo, the comparison uses the wrapped input.
        // Otherwise the input is unwrapped with ScriptVariable, so plain values are compared with
        // plain values.
        var otherValue = obj is IGH_Goo ? other : other.ScriptVariable();
        return StructuralObjectComparer.Instance.Equals(obj, otherValue);
      }, PredicateDescription(key, other, "=")));

      TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
      {
        if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object obj, false))
          GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");
        var otherValue = obj is IGH_Goo ? other : other.ScriptVariable();
        // Same lookup and comparison as the Equal output, negated.
        return !StructuralObjectComparer.Instance.Equals(obj, otherValue);
      }, PredicateDescription(key, other, "≠")));
    }

    /// <summary>
    /// Gives an empty description for a blank key or a null value. Otherwise, for example, key
    /// "Layer" with operator "=" gives "{0}.Layer = " followed by the value formatted by
    /// GH_Predicate.FormatValue.
    /// </summary>
    string PredicateDescription(GH_String key, IGH_Goo value, string _operator)
    {
      if (string.IsNullOrWhiteSpace(key?.Value))
        return string.Empty;

      if (value is null)
        return string.Empty;

      string lit = Types.GH_Predicate.FormatValue(value);
      return "{0}." + key?.Value + " " + _operator + " " + lit;
    }
  }
}
