/*
 * Reads or edits the tolerance part of an annotation style. SolveInstance takes a
 * tolerance-settings value from the first input, then reads six optional field inputs. If any
 * field is supplied, it converts the settings to an editable attributes object, overwrites only
 * the supplied fields and converts the result back. It then emits the settings and each field on
 * matching outputs. VariableParameterMaintenance attaches display labels to the integer parameters
 * on both sides.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Annotations;

public class Component_AnnotationStyleTolerances : ZuiComponent
{
  #region Params

  /// <summary>
  /// Order matters: SolveInstance reads these by position with an incrementing index, so each entry
  /// must line up with the matching TryGetData call and its target type. The 0 to 8 range on both
  /// resolution inputs matches the named values added in VariableParameterMaintenance.
  /// </summary>
  private static readonly ParamDefinition[] inputs =
  {
    new ParamDefinition(new Param_AnnotationToleranceSettings
    {
      Name = "Tolerance Settings",
      NickName = "To",
      Description = "Tolerance Settings",
      Optional = true
    }, ParamRelevance.Binding),
    new ParamDefinition(new Param_Integer
    {
      Name = "Tolerance Format",
      NickName = "Tf",
      Description = "Tolerance format:",
      Optional = true,
      Validate = Param_Integer.Validator.Error
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Integer
    {
      Name = "Tolerance Resolution",
      NickName = "Tr",
      Description = "Tolerance resolution",
      Optional = true,
      Minimum = 0,
      Maximum = 8,
      Validate = Param_Integer.Validator.Error
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Integer
    {
      Name = "Alt. Tolerance Resolution",
      NickName = "Ar",
      Description = "Alternate tolerance resolution",
      Optional = true,
      Minimum = 0,
      Maximum = 8,
      Validate = Param_Integer.Validator.Error
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Upper Value",
      NickName = "Uv",
      Description = "Tolerance upper value",
      Optional = true
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Lower Value",
      NickName = "Lv",
      Description = "Tolerance lower value",
      Optional = true
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Height Scale",
      NickName = "Hs",
      Description = "Tolerance height scale",
      Optional = true,
      Minimum = 0.0,
      Maximum = 1.0,
      Validate = Param_Number.Validator.Error
    }, ParamRelevance.Primary)
  };

  /// <summary>
  /// Mirrors the inputs entry for entry, because SolveInstance writes outputs with the same
  /// positional index scheme it uses for inputs.
  /// </summary>
  private static readonly ParamDefinition[] outputs =
  {
    new ParamDefinition(new Param_AnnotationToleranceSettings
    {
      Name = "Tolerance Settings",
      NickName = "To",
      Description = "Tolerance Settings"
    }, ParamRelevance.Binding),
    new ParamDefinition(new Param_Integer
    {
      Name = "Tolerance Format",
      NickName = "Tf",
      Description = "Tolerance format:"
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Integer
    {
      Name = "Tolerance Resolution",
      NickName = "Tr",
      Description = "Tolerance resolution"
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Integer
    {
      Name = "Alt. Tolerance Resolution",
      NickName = "Ar",
      Description = "Alternate tolerance resolution"
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Upper Value",
      NickName = "Uv",
      Description = "Tolerance upper value"
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Lower Value",
      NickName = "Lv",
      Description = "Tolerance lower value"
    }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number
    {
      Name = "Tolerance Height Scale",
      NickName = "Hs",
      Description = "Tolerance height scale"
    }, ParamRelevance.Primary)
  };

  #endregion

  public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

  public override Guid ComponentGuid => new Guid("{3cfd77d3-30d0-45f6-adeb-ea8defed58d3}");

  protected override Bitmap Icon => BitmapExtension.LoadSVG("ToleranceAttribute");

  public Component_AnnotationStyleTolerances() : base("Annotation Tolerance Settings",
    "AS-Tolerance",
    "Annotation Style Tolerance Settings",
    ModuleOptions.ComponentsCategory,
    "Annotations")
  { }

  protected override ParamDefinition[] Inputs => inputs;

  protected override ParamDefinition[] Outputs => outputs;

  /// <summary>
  /// Parameters are found by their Name strings, so renaming a definition above silently drops its
  /// labels here.
  /// </summary>
  public override void VariableParameterMaintenance()
  {
    base.VariableParameterMaintenance();

    // Visits every GH_ParameterSide so input and output parameters get the same labels. The type
    // pattern skips any side where the lookup finds no Param_Integer.
    foreach (GH_ParameterSide side in Enum.GetValues(typeof(GH_ParameterSide)) as GH_ParameterSide[])
    {
      if (Params.GetParam("Tolerance Format", side) is Param_Integer tol_fmt)
      {
        // Clearing first keeps repeated maintenance calls from stacking duplicate named values.
        tol_fmt.ClearNamedValues();
        // Format codes 0 to 3; SolveInstance reads this integer input as
        // DimensionStyle.ToleranceDisplayFormat.
        tol_fmt.AddNamedValue(0, "None", "No tolerance display");
        tol_fmt.AddNamedValue(1, "Symmetrical", "Symmetrical +/- tolerance");
        tol_fmt.AddNamedValue(2, "Deviation", "Distance +tol, -tol");
        tol_fmt.AddNamedValue(3, "Limits", "Distance with upper and lower limits");
      }

      if (Params.GetParam("Tolerance Resolution", side) is Param_Integer tol_res)
      {
        tol_res.ClearNamedValues();
        // Labels for indices 0 through 8, matching the Minimum and Maximum on the resolution
        // input.
        tol_res.AddNamedValue(0, "1");
        tol_res.AddNamedValue(1, "0.1");
        tol_res.AddNamedValue(2, "00.1");
        tol_res.AddNamedValue(3, "000.1");
        tol_res.AddNamedValue(4, "0000.1");
        tol_res.AddNamedValue(5, "00000.1");
        tol_res.AddNamedValue(6, "000000.1");
        tol_res.AddNamedValue(7, "0000000.1");
        tol_res.AddNamedValue(8, "00000000.1");
      }

      if (Params.GetParam("Alt. Tolerance Resolution", side) is Param_Integer alt_tol_res)
      {
        // Same labels as the primary resolution, kept separately for the alternate parameter.
        alt_tol_res.ClearNamedValues();
        alt_tol_res.AddNamedValue(0, "1");
        alt_tol_res.AddNamedValue(1, "0.1");
        alt_tol_res.AddNamedValue(2, "00.1");
        alt_tol_res.AddNamedValue(3, "000.1");
        alt_tol_res.AddNamedValue(4, "0000.1");
        alt_tol_res.AddNamedValue(5, "00000.1");
        alt_tol_res.AddNamedValue(6, "000000.1");
        alt_tol_res.AddNamedValue(7, "0000000.1");
        alt_tol_res.AddNamedValue(8, "00000000.1");
      }
    }
  }

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int index = 0;

    // Only a false result from reading the binding input stops the solve. A successful read can
    // still leave tolSettings null, which the attribute step below handles.
    if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationToleranceSettings? tolSettings))
      return;

    // Return values are ignored here; each field is later tested only through HasValue, so an
    // unsupplied input leaves its field untouched.
    TryGetData(DA, inputs[index++].Param.Name, out DimensionStyle.ToleranceDisplayFormat? tolerance_format);
    TryGetData(DA, inputs[index++].Param.Name, out int? tolerance_resolution);
    TryGetData(DA, inputs[index++].Param.Name, out int? alt_tolerance_resolution);
    TryGetData(DA, inputs[index++].Param.Name, out double? upperValue);
    TryGetData(DA, inputs[index++].Param.Name, out double? lowerValue);
    TryGetData(DA, inputs[index++].Param.Name, out double? tolerance_height_scale);

    // When no field is supplied, the incoming settings pass straight through to the outputs
    // without being rebuilt.
    if (AnyHasValue(tolerance_format, tolerance_resolution, alt_tolerance_resolution,
      upperValue, lowerValue, tolerance_height_scale))
    {
      // Falls back to empty attributes when no settings arrived. For example, a null settings
      // input with only Uv = 0.5 yields attributes whose sole assigned field is the upper value.
      var attr =
        tolSettings?.ToAttributes() ??
        new AnnotationToleranceSettings.Attributes();

      // Each assignment is guarded, so a field keeps the value from the incoming settings unless
      // its input supplied a new one.
      if (tolerance_format.HasValue) { attr.ToleranceFormat = tolerance_format; }
      if (tolerance_resolution.HasValue) { attr.ToleranceResolution = tolerance_resolution; }
      if (alt_tolerance_resolution.HasValue) { attr.AlternateToleranceResolution = alt_tolerance_resolution; }
      if (upperValue.HasValue) { attr.ToleranceUpperValue = upperValue; }
      if (lowerValue.HasValue) { attr.ToleranceLowerValue = lowerValue; }
      if (tolerance_height_scale.HasValue) { attr.ToleranceHeightScale = tolerance_height_scale; }

      // The as cast gives null if ToModelData returns some other type, and the check below then
      // suppresses all outputs.
      tolSettings = attr.ToModelData() as AnnotationToleranceSettings;
    }

    // Outputs are written only when settings exist, either passed through or rebuilt.
    if (tolSettings is { })
    {
      // Resets the index because outputs are addressed by their own positional order, independent
      // of the inputs.
      index = 0;
      // Lambdas let TrySetData read each property only when it sets that output.
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.ToleranceFormat);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.ToleranceResolution);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.AlternateToleranceResolution);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.ToleranceUpperValue);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.ToleranceLowerValue);
      TrySetData(DA, outputs[index++].Param.Name, () => tolSettings.ToleranceHeightScale);
    }
  }
}
