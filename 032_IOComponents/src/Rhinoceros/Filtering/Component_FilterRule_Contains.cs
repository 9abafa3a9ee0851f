/*
 * Builds a filter that tests text stored under a key on each object, using one of three modes
 * picked from the context menu: contains, starts with or ends with. The mode is kept per instance
 * and saved and loaded as an integer under "ContainsTextMode". It is shown as the component
 * message before each solve. Picking a different mode records an undo step and re-solves.
 * SolveInstance reads the key, text, case flag and culture, then emits a predicate. That predicate
 * fetches the keyed property by reflection, warns when it is not defined, and matches against
 * every string of an enumerable value or against the value converted to text.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Params;
using System;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Types = Grasshopper.Kernel.Types;

namespace IOComponents.Rhinoceros.Filtering
{
  public class Component_FilterRule_Contains : ZuiComponent
  {
    /// <summary>
    /// Case defaults to true, meaning case-sensitive matching. Culture defaults to the invariant
    /// culture. The reading order in SolveInstance follows this array.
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

      new ParamDefinition(
        new Param_String()
      {
        Name = "Text",
        NickName = "T",
        Description = "The text to search",
      }.SetDefaultValue(string.Empty)),

      new ParamDefinition(
        new Param_Boolean()
        {
        Name = "Case",
        NickName = "C",
        Description = "Compare using case-sensitive matching",
        Optional = true,
      }.SetDefaultValue(true),
      ParamRelevance.Primary),

      new ParamDefinition(
        new Param_Culture()
        {
          Name = "Culture",
          NickName = "Cu",
          Description = "Culture to use for string comparison",
          Optional = true,
        }.SetDefaultValue(CultureInfo.InvariantCulture),
        ParamRelevance.Primary)
    };

    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_Predicate()
      {
        Name = "Filter",
        NickName = "F",
        Description = "A filter that determines if a piece of text occurs within another text",
      }),
    };

    /// <summary>
    /// Write stores the numeric value and Read casts it back, so reordering these members changes
    /// what saved files mean.
    /// </summary>
    enum ContainsTextMode
    {
      Contains,
      StartsWith,
      EndsWith
    }
    /// <summary>
    /// A new instance starts at 0, which is Contains.
    /// </summary>
    ContainsTextMode Mode { get; set; }

    public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{e59e1368-a7c3-4a35-9f1d-8cf2cf67dc1b}");

    protected override Bitmap Icon => Properties.Resources.FilterRules_Contains_24x24;

    public override bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      // When the entry is absent, mode keeps its initial 0, so the component loads as Contains.
      int mode = 0;
      reader.TryGetInt32("ContainsTextMode", ref mode);
      Mode = (ContainsTextMode)mode;
      return base.Read(reader);
    }

    public override bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      writer.SetInt32("ContainsTextMode", (int)Mode);
      return base.Write(writer);
    }

    public Component_FilterRule_Contains() : base("Contains Text Filter", "Contains", "Create a filter that determines if a piece of text occurs within another text", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
    {
    }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);

      Menu_AppendSeparator(menu);
      // The checked flag marks the current mode. Each handler below ignores a click on the mode
      // already selected.
      Menu_AppendItem(menu, "Contains", this.ContainsClick, true, Mode == ContainsTextMode.Contains).ToolTipText = "When selected, this component will check the key to determine if it contains the input value.";
      Menu_AppendItem(menu, "Starts With", this.StartsClick, true, Mode == ContainsTextMode.StartsWith).ToolTipText = "When selected, this component will check the key to determine if it starts with the input value.";
      Menu_AppendItem(menu, "Ends With", this.EndsExClick, true, Mode == ContainsTextMode.EndsWith).ToolTipText = "When selected, this component will check the key to determine if it ends with the input value.";
    }
    private void ContainsClick(object sender, EventArgs e)
    {
      // Returning early avoids an undo record and a recompute when nothing changes.
      if (Mode == ContainsTextMode.Contains)
        return;

      // The undo event is recorded before the mode changes, so undoing restores the previous mode.
      RecordUndoEvent("Match Text Mode Changed");
      Mode = ContainsTextMode.Contains;
      // Expiring the solution re-runs BeforeSolveInstance and SolveInstance, which refreshes the
      // message and rebuilds the predicate for the new mode.
      this.ExpireSolution(true);
    }

    private void StartsClick(object sender, EventArgs e)
    {
      if (Mode == ContainsTextMode.StartsWith)
        return;

      RecordUndoEvent("Match Text Mode Changed");
      Mode = ContainsTextMode.StartsWith;
      this.ExpireSolution(true);
    }

    private void EndsExClick(object sender, EventArgs e)
    {
      if (Mode == ContainsTextMode.EndsWith)
        return;

      RecordUndoEvent("Match Text Mode Changed");
      Mode = ContainsTextMode.EndsWith;
      this.ExpireSolution(true);
    }

    protected override void BeforeSolveInstance()
    {
      base.BeforeSolveInstance();
      // The message shows the enum member name, for example "StartsWith".
      Message = Mode.ToString();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;
      if (!TryGetData(DA, inputs[index++].Param.Name, out GH_String key)) { return; }
      if (!TryGetData(DA, inputs[index++].Param.Name, out GH_String txt)) { return; }
      // A nullable bool lets the case flag come through without a value.
      if (!TryGetData(DA, inputs[index++].Param.Name, out bool? @case)) { return; }
      if (!TryGetData(DA, inputs[index++].Param.Name, out GH_Culture cult)) { return; }

      // An empty search text is accepted; it is also the default. Only null stops the solve.
      string substring = txt?.Value;

      if (substring is null)
        return;

      // A null, empty or whitespace key gives no output.
      if (string.IsNullOrWhiteSpace(key?.Value))
        return;

      var culture = cult?.Value ?? CultureInfo.InvariantCulture;
      // Only an explicit false turns on ignoreCase. Both true and null keep case-sensitive
      // matching.
      bool ignoreCase = @case is false;

      index = 0;
      // The three branches differ only in the GH_PatternMatching method they call and the operator
      // name in the description.
      switch (Mode)
      {
        case ContainsTextMode.Contains:
          TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
          {
            // A lookup failure only adds a warning, and evaluation continues. The warning goes to
            // whichever component is solving when the predicate runs, if there is one.
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object obj, false))
              GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");

            // For a collection of strings the filter passes when any element matches, so an empty
            // collection gives false.
            if (obj is System.Collections.Generic.IEnumerable<string> en)
            {
              return en.Any((item) => GH_PatternMatching.Contains(item, substring, ignoreCase, culture));
            }
            else
            {
              // Any other value is converted to text with both primary and secondary conversions.
              // If conversion fails, the object does not pass.
              if (!GH_Convert.ToString(obj, out string text, GH_Conversion.Both))
                return false;

              return GH_PatternMatching.Contains(text, substring, ignoreCase, culture);
            }
          }, PredicateDescription(key, substring, "Contains")));
          break;

        case ContainsTextMode.StartsWith:
          TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
          {
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object obj, false))
              GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");
            if (obj is System.Collections.Generic.IEnumerable<string> en)
            {
              return en.Any((item) => GH_PatternMatching.StartsWith(item, substring, ignoreCase, culture));
            }
            else
            {
              if (!GH_Convert.ToString(obj, out string text, GH_Conversion.Both))
                return false;

              return GH_PatternMatching.StartsWith(text, substring, ignoreCase, culture);
            }
          }, PredicateDescription(key, substring, "StartsWith")));
          break;

        case ContainsTextMode.EndsWith:
          TrySetData(DA, outputs[index++].Param.Name, () => new Types.GH_Predicate((x) =>
          {
            if (!ReflectionExtensions.TryGetPropertyValue(key?.Value, x, out object obj, false))
              GH_Component.SolvingComponent.Current?.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{key?.Value}' is not defined on '{x}'");

            if (obj is System.Collections.Generic.IEnumerable<string> en)
            {
              return en.Any((item) => GH_PatternMatching.EndsWith(item, substring, ignoreCase, culture));
            }
            else
            {
              if (!GH_Convert.ToString(obj, out string text, GH_Conversion.Both))
                return false;

              return GH_PatternMatching.EndsWith(text, substring, ignoreCase, culture);
            }
          }, PredicateDescription(key, substring, "EndsWith")));
          break;
      }
    }

    /// <summary>
    /// The "{0}" is kept as a literal placeholder for the tested object. For example, key "Name" in
    /// StartsWith mode gives "{0}.Name.StartsWith(…)", with the search text formatted by
    /// GH_Predicate.FormatValue inside the parentheses.
    /// </summary>
    static string PredicateDescription(GH_String key, string substring, string _operator)
    {
      string lit = Types.GH_Predicate.FormatValue(substring);
      return "{0}." + key?.Value + "." + _operator + "(" + lit + ")";
    }

  }
}
