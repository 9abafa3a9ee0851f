/*
 * Reads an annotation and can assign a dimension style, text, model-space scale and grouped
 * settings overrides to a copy of it, then outputs the annotation with its style, text, scale and
 * override settings. The input and output arrays are looked up by parameter name through
 * `ZuiComponent`. `SolveInstance` walks both arrays with running indices, so the array order must
 * match the order of the `TryGetData` and `TrySetData` calls. When no optional input carries a
 * value, the input annotation is passed through unchanged and its current overrides are reported.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using System;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
  public class Component_AssignAnnotationStyle : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.primary;
    public override Guid ComponentGuid => new Guid("{55fb8124-766b-4d36-935a-ebb182d867dc}");
    protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("AssignDimensionStyle");

    public Component_AssignAnnotationStyle()
      : base("Annotation Attributes", "A-Attributes", "Get-Set annotation style and overriden settings",
          ModuleOptions.ComponentsCategory, "Annotations") { }

    /// <summary>
    /// Input slots in the order `SolveInstance` reads them. Slot 0 is the annotation and binds the
    /// solve. Every later slot is optional, and a missing value leaves that property of the
    /// annotation as it is.
    /// </summary>
    static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
    {
      new (
        new Param_Geometry(){ Name = "Annotation", NickName = "A", Description = "The annotation" },
        ParamRelevance.Binding
       ),
      new (
        new Param_ModelDimensionStyle(){ Name = "Style", NickName = "S", Description = "The annotation style.", Optional = true },
        ParamRelevance.Primary
      ),
      new(
        new Param_String(){ Name = "Text Override", NickName = "T", Description = "Dimension text.", Optional = true },
        ParamRelevance.Primary
      ),
      new(
        new Param_Number(){ Name = "Scale Override", NickName = "So", Description = "Model space scale", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationTextSettings(){ Name = "Text Settings", NickName = "Ts", Description = "Text settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationDimensionSettings(){ Name = "Dimension Settings", NickName = "Ds", Description = "Dimension settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationArrowSettings(){ Name = "Arrow Settings", NickName = "As", Description = "Arrow settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationUnitsSettings(){ Name = "Units Settings", NickName = "Us", Description = "Units settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationToleranceSettings(){ Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationLeaderSettings(){ Name = "Leader Settings", NickName = "Ls", Description = "Leader settings overrides applied to the annotation", Optional = true },
        ParamRelevance.Secondary
      ),
    };

    /// <summary>
    /// Output slots in the same order as the inputs, so each setting read in can be read back out.
    /// `SolveInstance` fills them by a running index, so reordering entries here or there shifts
    /// every later value into the wrong output.
    /// </summary>
    static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
    {
      new (
        new Param_Geometry(){ Name = "Annotation", NickName = "A", Description = "The annotation" },
        ParamRelevance.Binding
      ),
      new (
        new Param_ModelDimensionStyle(){ Name = "Style", NickName = "S", Description = "The annotation style." },
        ParamRelevance.Primary
      ),
      new(
        new Param_String(){ Name = "Text Override", NickName = "T", Description = "Dimension text.", Optional = true },
        ParamRelevance.Primary
      ),
      new(
        new Param_Number(){ Name = "Scale Override", NickName = "So", Description = "Model space scale" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationTextSettings(){ Name = "Text Settings", NickName = "Ts", Description = "Text settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationDimensionSettings(){ Name = "Dimension Settings", NickName = "Ds", Description = "Dimension settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationArrowSettings(){ Name = "Arrow Settings", NickName = "As", Description = "Arrow settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationUnitsSettings(){ Name = "Units Settings", NickName = "Us", Description = "Units settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationToleranceSettings(){ Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
      new(
        new Param_AnnotationLeaderSettings(){ Name = "Leader Settings", NickName = "Ls", Description = "Leader settings overrides applied to the annotation" },
        ParamRelevance.Secondary
      ),
    };

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Converts the first input to an annotation, then gathers the nine optional inputs. It applies
    /// them to a duplicate only if at least one is present. Finally it writes the annotation,
    /// style, text, scale and the six settings groups to the outputs.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int inputIndex = 0, outputIndex = 0;
      // `inputIndex++` moves past the annotation slot whether or not the read succeeds. Without an
      // annotation nothing is output.
      if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Grasshopper.Kernel.Types.IGH_GeometricGoo _geo))
        return;

      // Conversion is tried in three steps: a direct type match, then `CastTo`, then wrapping the
      // script variable when it is a Rhino `AnnotationBase`. The error is raised only when all
      // three fail.
      if (_geo is not GH_AnnotationBase baseAnno &&
          !_geo.CastTo(out baseAnno))
      {
        if (_geo.ScriptVariable() is not Rhino.Geometry.AnnotationBase scriptVarAnno ||
            (baseAnno = GH_Convert.ToGeometricGoo(scriptVarAnno) as GH_AnnotationBase) is null)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {_geo.TypeName} to Annotation.");
          return;
        }
      }

      // Each line reads the next slot and advances `inputIndex`. `|=` always evaluates its right
      // side, so all nine reads run even after `anyInput` is already true. `anyInput` is true when
      // at least one read succeeds with a non-null value; for example, only a text string sets it
      // through the text line alone.
      bool anyInput = false;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelDimensionStyle style) && style is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out string overrideText) && overrideText != null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out double? scaleOverride) && scaleOverride.HasValue;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationTextSettings textSettings) && textSettings is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationDimensionSettings dimSettings) && dimSettings is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationArrowSettings arrowSettings) && arrowSettings is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationUnitsSettings unitSettings) && unitSettings is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationToleranceSettings toleranceSettings) && toleranceSettings is not null;
      anyInput |= TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationLeaderSettings leaderSettings) && leaderSettings is not null;

      // A duplicate is made only when something will change, so the input annotation is never
      // modified. With no inputs, the same object is passed straight to the outputs.
      var duplicate = anyInput ? baseAnno.DuplicateAnnotation() : baseAnno;
      // The overrides are read before any change, so the settings outputs report the input's
      // overrides when nothing is set; when something is, they are read again below before merging.
      var dimOverrides = duplicate.GetOverrides();

      if (anyInput)
      {
        // The reference ID is cleared on the modified copy, since it no longer matches what that
        // ID pointed to.
        duplicate.ReferenceID = Guid.Empty;

        if (style is not null)
        {
          duplicate.Value.ParentDimensionStyle = style.ToDimensionStyle(null);

          // When the original annotation has property overrides, its effective dimension style is
          // set as the override style on the copy. This keeps those overrides after the parent
          // style is replaced above.
          if (baseAnno.Value.HasPropertyOverrides)
          {
            // Apply slection dim style overrides to the created annotation
            duplicate.Value.SetOverrideDimStyle(baseAnno.Value.DimensionStyle);
          }

          duplicate.Style = style;
        }

        if (scaleOverride.HasValue)
        {
          duplicate.Value.DimensionScale = scaleOverride.Value;
        }

        if (overrideText != null)
        {
          duplicate.TextFormula = overrideText;
        }

        // Wrapped text is wrapped again after the style, scale or text above may have changed it.
        if (duplicate.Value.TextIsWrapped)
        {
          duplicate.Value.WrapText();
        }

        // Read again so the merge starts from the style, scale and text set above.
        dimOverrides = duplicate.GetOverrides();

        // Each settings group writes its values into the same `dimOverrides`, one after another. A
        // group with no input is skipped by `?.`. Where two groups touch the same field, the later
        // call in this list wins.
        textSettings?.GetDimensionStyle(ref dimOverrides);
        dimSettings?.GetDimensionStyle(ref dimOverrides);
        arrowSettings?.GetDimensionStyle(ref dimOverrides);
        unitSettings?.GetDimensionStyle(ref dimOverrides);
        toleranceSettings?.GetDimensionStyle(ref dimOverrides);
        leaderSettings?.GetDimensionStyle(ref dimOverrides);

        // The merged overrides are written back to the copy. Without this step, none of the six
        // settings groups would reach the annotation.
        duplicate.SetOverrides(dimOverrides);
      }

      // Outputs are written in the same order as the `outputs` array. Each value is passed as a
      // lambda, so it is computed only when `TrySetData` asks for it.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => duplicate);

      TrySetData(DA, outputs[outputIndex++].Param.Name, () => duplicate.Style);
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => duplicate.TextFormula);

      // Scale is reported only when the Scale field is overridden on the annotation. Otherwise
      // `default(double?)` yields null, so the output holds no number rather than the inherited
      // style scale.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => duplicate.Value.IsPropertyOverridden(Rhino.DocObjects.DimensionStyle.Field.Scale)
        ? duplicate.Value.DimensionScale
        : default(double?));

      // All six settings outputs are built from `dimOverrides`. When inputs were applied, this is
      // the merged set that was written back. When nothing was applied, it is the input
      // annotation's own overrides.
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
      TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationLeaderSettings.Attributes.From(dimOverrides));
    }
  }
}
