/*
 * Reads up to five optional drafting-scale settings from the inputs and applies each supplied
 * value to the active Rhino document. Unset flags and non-positive scales are skipped, and all
 * writes share one undo record. It then reports the document's resulting values on five matching
 * outputs. Inputs and outputs are resolved by parameter name through a running index into the
 * static definition arrays, so each array's order must match the order of the TryGetData and
 * TrySetData calls. AddedToDocument renames any parameter still called "Hatch Scale Enabled" so
 * that these name lookups find it.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Drafting
{
  public class Component_DraftingScale : ZuiComponent
  {
    #region Component Details

    public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{accca90f-6fb7-4c68-b8f4-dcfa3a68dd6c}");

    protected override Bitmap Icon => BitmapExtension.LoadSVG("DraftingModelSpaceScale");

    public Component_DraftingScale() : base("Drafting Scale", "Drafting Scale", "Get or set the scale factor for annotations, linetypes, and/or hatch patterns.", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

    #endregion

    /// <summary>
    /// SolveInstance reads these in array order as nullable values. A null value leaves that
    /// document setting unchanged, so every input can be left unset.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    [
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Annotation Model Scaling",
          NickName = "Ams",
          Description = "Enable model space scaling for annotations",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Annotation Layout Scaling",
          NickName = "Als",
          Description = "Enable layout space scaling for annotations",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Hatch Scaling",
          NickName = "Hs",
          Description = "Enable model space scaling for hatches",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Hatch Scale",
          NickName = "Hsf",
          Description = "The model space hatch pattern scale factor",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Linetype Scale",
          NickName = "Lsf",
          Description = "The model space linetype scale factor",
          Optional = true,
        },
        ParamRelevance.Primary
      ),
    ];

    protected override ParamDefinition[] Inputs => inputs;

    /// <summary>
    /// The order must stay in step with the TrySetData calls at the end of SolveInstance, which
    /// take names from this array by position.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    [
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Annotation Model Scaling",
          NickName = "Ams",
          Description = "Enable model space scaling for annotations",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Annotation Layout Scaling",
          NickName = "Als",
          Description = "Enable layout space scaling for annotations",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Boolean()
        {
          Name = "Hatch Scaling",
          NickName = "Hs",
          Description = "Enable model space scaling for hatches",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Hatch Scale",
          NickName = "Hsf",
          Description = "The model space hatch pattern scale factor",
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Linetype Scale",
          NickName = "Lsf",
          Description = "The model space linetype scale factor",
        },
        ParamRelevance.Primary
      ),
    ];

    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Renaming happens before the base call, so the base logic already sees "Hatch Scaling".
    /// SolveInstance finds parameters only by name, so a parameter left as "Hatch Scale Enabled"
    /// would not match the definitions.
    /// </summary>
    public override void AddedToDocument(GH_Document document)
    {
      IGH_Param oldInput = this.Params.Input.FirstOrDefault(x => x.Name == "Hatch Scale Enabled");
      if (oldInput != null)
        oldInput.Name = "Hatch Scaling";

      IGH_Param oldOutput = this.Params.Output.FirstOrDefault(x => x.Name == "Hatch Scale Enabled");
      if (oldOutput != null)
        oldOutput.Name = "Hatch Scaling";

      base.AddedToDocument(document);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index;

      // Inputs
      index = 0;
      // Each read advances the index to the next definition. If any read fails, the method returns
      // before the document is touched or any output is set.
      if (!TryGetData(DA, inputs[index++].Param.Name, out bool? annotationModelScalingEnabled))
        return;

      if (!TryGetData(DA, inputs[index++].Param.Name, out bool? annotationLayoutScalingEnabled))
        return;

      if (!TryGetData(DA, inputs[index++].Param.Name, out bool? hatchScalingEnabled))
        return;

      if (!TryGetData(DA, inputs[index++].Param.Name, out double? hatchScale))
        return;

      if (!TryGetData(DA, inputs[index++].Param.Name, out double? linetypeScale))
        return;

      // With no active document, the method exits before opening an undo record and sets no
      // outputs.
      RhinoDoc document = Grasshopper.Instances.ActiveRhinoDoc;
      if (document == null)
        return;

      // All setting changes are grouped under one undo step named after the component. The finally
      // block closes the record even if a setter throws.
      uint recordNumber = document.BeginUndoRecord(this.Name);
      try
      {
        // A value is written only when it differs from the document's current value, which avoids
        // assigning an unchanged setting.
        if (annotationModelScalingEnabled is { } ams && ams != document.ModelSpaceAnnotationScalingEnabled)
          document.ModelSpaceAnnotationScalingEnabled = ams;

        if (annotationLayoutScalingEnabled is { } als && als != document.LayoutSpaceAnnotationScalingEnabled)
          document.LayoutSpaceAnnotationScalingEnabled = als;

        // A scale factor must exceed RhinoMath.SqrtEpsilon. An input of 0 or -2 is ignored, so the
        // document keeps its current linetype scale.
        if (linetypeScale is { } lsf and > RhinoMath.SqrtEpsilon && lsf != document.Linetypes.LinetypeScale)
          document.Linetypes.LinetypeScale = lsf;

        if (hatchScale is { } hsf and > RhinoMath.SqrtEpsilon && hsf != document.ModelSpaceHatchScale)
          document.ModelSpaceHatchScale = hsf;

        if (hatchScalingEnabled is { } hs && hs != document.ModelSpaceHatchScalingEnabled)
          document.ModelSpaceHatchScalingEnabled = hs;
      }
      finally
      {
        document.EndUndoRecord(recordNumber);
      }

      index = 0;
      // The outputs read back from the document rather than echoing the inputs. An Hsf input of 0
      // is rejected above, so the Hsf output shows the document's existing hatch scale.
      TrySetData(DA, outputs[index++].Param.Name, () => document.ModelSpaceAnnotationScalingEnabled);
      TrySetData(DA, outputs[index++].Param.Name, () => document.LayoutSpaceAnnotationScalingEnabled);
      TrySetData(DA, outputs[index++].Param.Name, () => document.ModelSpaceHatchScalingEnabled);
      TrySetData(DA, outputs[index++].Param.Name, () => document.ModelSpaceHatchScale);
      TrySetData(DA, outputs[index++].Param.Name, () => document.Linetypes.LinetypeScale);
    }
  }
}
