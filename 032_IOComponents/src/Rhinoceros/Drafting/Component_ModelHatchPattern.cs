/*
 * Creates a new hatch pattern or edits an existing one from optional name, description, line list,
 * unit and scaling-style inputs, then exposes the resulting pattern's fields as outputs.
 * VariableParameterMaintenance fills the Units and Scaling Style inputs with fixed named choices.
 * SolveInstance merges any supplied values into the attributes of the incoming pattern, or into
 * fresh attributes, and converts them back into a pattern. The pattern itself reaches the first
 * output only when a pattern or a name was supplied; otherwise only its parts are written.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.Rhinoceros.Drafting
{
  public class Component_ModelHatchPattern : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these by stepping an index through this array, so their order must match
    /// the reads there; Hatch Lines takes the same ModelHatchLine type that the hatch line
    /// component outputs.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        new Param_ModelHatchPattern()
        {
          Name = "Hatch Pattern",
          NickName = "P",
          Description = "The Rhino model hatch pattern.",
          Optional = true
        },
        relevance: ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the hatch pattern",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_String()
        {
          Name = "Description",
          NickName = "D",
          Description = "The description of the hatch pattern",
          Optional = true
        },
        relevance: ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_ModelHatchLine()
        {
          Name = "Hatch Lines",
          NickName = "L",
          Description = "A list of hatch lines which define the pattern.",
          Optional = true,
          Access = GH_ParamAccess.list
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_ModelUnitSystem()
        {
          Name = "Units",
          NickName = "U",
          Description = "Units used to define the pattern.",
          Optional = true
        },
        relevance: ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Integer()
        {
          Name = "Scaling Style",
          NickName = "Ss",
          Description = "Display Scaling Style: \r\n" +
                        $"{DisplayScalingStyle.Drafting:D}) Drafting (Pattern is scaled acording to the viewport scale)\r\n" +
                        $"{DisplayScalingStyle.Model:D}) Model (No scaling is applied to the pattern)",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_ModelHatchPattern()
        {
          Name = "Hatch Pattern",
          NickName = "P",
          Description = "The Rhino model hatch pattern.",
        },
        relevance: ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "The name of the hatch pattern",
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_String()
        {
          Name = "Description",
          NickName = "D",
          Description = "The description of the hatch pattern",
        },
        relevance: ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_ModelHatchLine()
        {
          Name = "Hatch Lines",
          NickName = "L",
          Description = "A list of hatch lines which define the pattern.",
          Access = GH_ParamAccess.list
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_ModelUnitSystem()
        {
          Name = "Units",
          NickName = "U",
          Description = "Units used to define the pattern."
        },
        relevance: ParamRelevance.Secondary
      ),
      new ParamDefinition
      (
        new Param_Integer()
        {
          Name = "Scaling Style",
          NickName = "Ss",
          Description = "Display Scaling Style: \r\n" +
                        $"{DisplayScalingStyle.Drafting:D}) Drafting (Pattern is scaled acording to the viewport scale)\r\n" +
                        $"{DisplayScalingStyle.Model:D}) Model (No scaling is applied to the pattern)"
        },
        relevance: ParamRelevance.Primary
      ),
    };

    public override GH_Exposure Exposure => GH_Exposure.tertiary;
    public override Guid ComponentGuid => new Guid("{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("HatchPatternAttribute");

    public Component_ModelHatchPattern() : base("Model Hatch Pattern", "Hatch Pattern", "Model Hatch Pattern", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Runs base maintenance first, then looks each input up by name, so a missing Units or Scaling
    /// Style parameter is skipped rather than indexed.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      var units_index = Params.IndexOfInputParam("Units");
      // Limits the Units input to three choices: a '<No units>' entry built on UnitSystem.None,
      // plus millimeters and inches.
      if (units_index >= 0) (Params.Input[units_index] as Param_ModelUnitSystem).Values = new ModelUnitSystem[]
      {
        new ModelUnitSystem.Value(Rhino.UnitSystem.None, "<No units>", 1),
        ModelUnitSystem.Value.Millimeters,
        ModelUnitSystem.Value.Inches,
      };

      var display_style_param = Params.IndexOfInputParam("Scaling Style");
      if (display_style_param >= 0 && Params.Input[display_style_param] is Param_Integer integer)
      {
        // Named values are cleared before being added so repeated maintenance calls do not stack
        // duplicate Drafting and Model entries.
        integer.ClearNamedValues();
        integer.AddNamedValue("Drafting", (int)DisplayScalingStyle.Drafting);
        integer.AddNamedValue("Model", (int)DisplayScalingStyle.Model);
      }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int input_index = 0;
      if (!TryGetData(DA, inputs[input_index++].Param.Name, out ModelHatchPattern element)) return;
      // A failed read of the pattern or of the name ends the solve with no outputs; the remaining
      // reads ignore their result and rely on null checks.
      if (!TryGetData(DA, inputs[input_index++].Param.Name, out string name)) return;
      TryGetData(DA, inputs[input_index++].Param.Name, out string notes);
      TryGetDataList(DA, inputs[input_index++].Param.Name, out ModelHatchLine[] lines);
      TryGetData(DA, inputs[input_index++].Param.Name, out ModelUnitSystem units);
      // Scaling Style arrives through an integer parameter but is read as a nullable
      // DisplayScalingStyle.
      TryGetData(DA, inputs[input_index++].Param.Name, out DisplayScalingStyle? scaling_style);

      // Casting to object makes this a reference comparison between a pattern and a string, which
      // can only be equal when both are null; valid therefore means a pattern or a name was
      // supplied, so giving only lines yields false.
      var valid = (object)element != name;

      // Attributes are rebuilt only when a name, notes, lines, units or scaling style are given.
      // With none of them, the incoming pattern passes through unchanged.
      if (AnyHasValue(name, notes, lines, units, scaling_style))
      {
        if (!valid) AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new hatch pattern,\r\nor use the 'Hatch Pattern' input to modify an existing one.");

        // An invalid name is an error that stops the solve, so nothing is output even when an
        // incoming pattern exists.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid hatch pattern name.");
          return;
        }

        // Edits start from the incoming pattern's attributes, so fields without an input keep
        // their current values; without a pattern, new attributes are used.
        var attributes = element?.ToAttributes() ?? new ModelHatchPattern.Attributes();
        if (name != null) attributes.Name = name;
        if (notes != null) attributes.Notes = notes;
        if (lines != null) attributes.Lines = lines;
        if (units != null) attributes.Units = (ModelUnitSystem.Value) units;
        if (scaling_style != null) attributes.ScalingStyle = scaling_style;
        // The result is cast with as, so if the conversion does not yield a ModelHatchPattern,
        // element becomes null and the block below writes no outputs.
        element = attributes.ToModelData() as ModelHatchPattern;
      }

      // Element is null here when no pattern and no overriding value were given, or when the cast
      // above failed; in both cases every output stays empty.
      if (element != null)
      {
        int output_index = 0;
        // When valid is false, this output is null while the parts below are still written, so a
        // nameless pattern built from lines alone can be inspected but is not passed on as a
        // pattern.
        TrySetData(DA, outputs[output_index++].Param.Name, () => valid ? element : null);
        TrySetData(DA, outputs[output_index++].Param.Name, () => element.Name);
        TrySetData(DA, outputs[output_index++].Param.Name, () => element.Notes);
        TrySetDataList(DA, outputs[output_index++].Param.Name, () => element.Lines);
        TrySetData(DA, outputs[output_index++].Param.Name, () => element.Units);
        TrySetData(DA, outputs[output_index++].Param.Name, () => element.ScalingStyle);
      }
    }
  }
}
