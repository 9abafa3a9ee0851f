/*
 * Builds or edits clipping drawing settings in a Grasshopper component: it takes an optional
 * settings object plus thirteen optional overrides and returns the resulting settings together
 * with each of its fields. The static constructor fills two shared parameter tables, and the
 * Inputs and Outputs properties hand them to ZuiComponent. VariableParameterMaintenance attaches
 * pick-list names to the two integer inputs. SolveInstance reads inputs by position in the inputs
 * table, overlays every given override on the incoming settings or on empty attributes, converts
 * back, and writes outputs in the order of the outputs table. Both tables and both reading
 * sequences must therefore keep the same order.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using IOComponents.Properties;
using Rhino.DocObjects;

namespace IOComponents.Rhinoceros.Drafting
{
  public class Component_ClippingDrawingSettings : ZuiComponent
  {
    #region ZuiComponent
    /// <summary>
    /// Shared by every instance and filled once by the static constructor. SolveInstance looks up
    /// parameter names here by index, so its reading order is tied to this array's order.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] inputs;
    /// <summary>
    /// Output table with the same order as the inputs. SolveInstance relies on that order when it
    /// writes results with a running index.
    /// </summary>
    private static readonly ZuiComponent.ParamDefinition[] outputs;

    public override GH_Exposure Exposure
    {
      // Combines two exposure flags with a bitwise OR. This places the component in the fifth
      // exposure group and also marks it as obscure.
      get { return GH_Exposure.quinary | GH_Exposure.obscure; }
    }

    public override Guid ComponentGuid
    {
      // Grasshopper identifies this component type by this fixed GUID, including in saved
      // definitions, so it must stay constant.
      get { return new Guid("bfa2f8ef-3014-44f9-afa7-39130a7b76a1"); }
    }

    protected override Bitmap Icon
    {
      get { return Resources.ClippingDrawingSettings_24x24; }
    }

    /// <summary>
    /// Only passes display text and the module's category and subcategory to the base class. All
    /// parameters come from the static tables.
    /// </summary>
    public Component_ClippingDrawingSettings()
      : base
      (
        name: "Clipping Drawing Settings",
        nickname: "Drawing Settings",
        description: "Clipping Drawing Settings",
        category: ModuleOptions.ComponentsCategory,
        subCategory: ModuleOptions.DraftingSubcategory
      )
    { }

    /// <summary>
    /// Returns the shared static table rather than a per-instance copy, so every instance sees the
    /// same definitions.
    /// </summary>
    protected override ZuiComponent.ParamDefinition[] Inputs
    {
      get { return inputs; }
    }

    protected override ZuiComponent.ParamDefinition[] Outputs
    {
      get { return outputs; }
    }

    /// <summary>
    /// Runs once before first use of the type, so both tables exist before any Inputs or Outputs
    /// getter is read.
    /// </summary>
    static Component_ClippingDrawingSettings()
    {
      // The first entry, the settings object, has Binding relevance and every other entry is
      // Primary. All inputs are optional, so any subset can be wired. The enum-based descriptions
      // cast each member to int and format it with "D", so the numbers shown always match the
      // current enum values.
      inputs = new ZuiComponent.ParamDefinition[]
      {
        new ZuiComponent.ParamDefinition
        (
          into: new Param_ClippingDrawingSettings
          {
            Name = @"Settings",
            NickName = "S",
            Description = "Clipping Drawing Settings",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Binding
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Integer
          {
            Name = @"Attributes Source",
            NickName = @"As",
            Description = "Attributes Source: \r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.OutputLayers:D}) By Output Layers\r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.SourceLayers:D}) By Source Layers\r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.InputObjects:D}) By Input Objects",
            Optional = true,
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Integer
          {
            Name = @"Label Style",
            NickName = @"Ls",
            Description = "Drawing Label Style: \r\n" +
                          $"{(int)SectionLabelStyle.None:D}) None\r\n" +
                          $"{(int)SectionLabelStyle.TextIsAlsoAdded:D}) Dot\r\n" +
                          $"{(int)SectionLabelStyle.TextIsNotAdded:D}) Text",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Section Hatch",
            NickName = @"Sh",
            Description = "If true, section hatches will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Section Surface",
            NickName = @"Ss",
            Description = "If true, section surfaces will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Background",
            NickName = @"B",
            Description = "If true, two-dimensional background edges will be added to the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Tangents",
            NickName = @"T",
            Description = "If true, tangent edges will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Hidden",
            NickName = @"H",
            Description = "If true, hidden edges will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Silhouette",
            NickName = @"S",
            Description = "If true, silhouette edges will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Annotations",
            NickName = @"A",
            Description = "If true, annotations will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Dimensions",
            NickName = @"Dm",
            Description = "If true, dimensions will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Leaders",
            NickName = @"L",
            Description = "If true, leaders will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Text",
            NickName = @"T",
            Description = "If true, text will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Dots",
            NickName = @"Dt",
            Description = "If true, dots will be included in the clipping drawing.",
            Optional = true
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        )
      };

      // Mirrors the input table entry for entry, but with no Optional flags. SolveInstance writes
      // these by position, so an entry must not be inserted here unless the matching write moves
      // with it.
      outputs = new ZuiComponent.ParamDefinition[]
      {
        new ZuiComponent.ParamDefinition
        (
          into: new Param_ClippingDrawingSettings
          {
            Name = @"Settings",
            NickName = "S",
            Description = "Clipping Drawing Settings",
          },
          relevance: ZuiComponent.ParamRelevance.Binding
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Integer
          {
            Name = @"Attributes Source",
            NickName = @"As",
            Description = "Attributes Source: \r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.OutputLayers:D}) By Output Layers\r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.SourceLayers:D}) By Source Layers\r\n" +
                          $"{(int)ClippingDrawingSettings.AttributeSource.InputObjects:D}) By Input Objects",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Integer
          {
            Name = @"Label Style",
            NickName = @"Ls",
            Description = "Drawing Label Style: \r\n" +
                          $"{(int)SectionLabelStyle.None:D}) None\r\n" +
                          $"{(int)SectionLabelStyle.TextIsAlsoAdded:D}) Dot\r\n" +
                          $"{(int)SectionLabelStyle.TextIsNotAdded:D}) Text",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Section Hatch",
            NickName = @"Sh",
            Description = "If true, section hatches will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Section Surface",
            NickName = @"Ss",
            Description = "If true, section surfaces will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Background",
            NickName = @"B",
            Description = "If true, two-dimensional background edges will be added to the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Tangents",
            NickName = @"T",
            Description = "If true, tangent edges will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Hidden",
            NickName = @"H",
            Description = "If true, hidden edges will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Silhouette",
            NickName = @"S",
            Description = "If true, silhouette edges will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Annotations",
            NickName = @"A",
            Description = "If true, annotations will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Dimensions",
            NickName = @"Dm",
            Description = "If true, dimensions will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Leaders",
            NickName = @"L",
            Description = "If true, leaders will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Text",
            NickName = @"T",
            Description = "If true, text will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        ),
        new ZuiComponent.ParamDefinition
        (
          into: new Param_Boolean
          {
            Name = @"Dots",
            NickName = @"Dt",
            Description = "If true, dots will be included in the clipping drawing.",
          },
          relevance: ZuiComponent.ParamRelevance.Primary
        )
      };
    }

    /// <summary>
    /// The base maintenance runs first, and the named values are then reapplied to whichever
    /// integer inputs currently exist.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // IndexOfInputParam gives a negative index when no input has this name, so the guard below
      // skips the work when the parameter is not present.
      var labelStyleParamIndex = Params.IndexOfInputParam(@"Label Style");
      if (labelStyleParamIndex >= 0)
      {
        // The pattern match only proceeds when the parameter is still an integer parameter. It
        // also binds it for the named-value calls.
        if
        (
          Params.Input[labelStyleParamIndex] is Param_Integer labelStyleParam
        )
        {
          // Clearing first keeps repeated maintenance calls from piling up duplicate entries. The
          // three names then follow the same order and values as the description text, for example
          // "Dot" for TextIsAlsoAdded.
          labelStyleParam.ClearNamedValues();
          labelStyleParam.AddNamedValue(@"None", (int)SectionLabelStyle.None);
          labelStyleParam.AddNamedValue(@"Dot", (int)SectionLabelStyle.TextIsAlsoAdded);
          labelStyleParam.AddNamedValue(@"Text", (int)SectionLabelStyle.TextIsNotAdded);
        }
      }

      // The same lookup-and-guard pattern as for Label Style, applied to the Attributes Source
      // input.
      var attributesSourceParamIndex = Params.IndexOfInputParam(@"Attributes Source");
      if (attributesSourceParamIndex >= 0)
      {
        if
        (
          Params.Input[attributesSourceParamIndex] is Param_Integer attributesSourceParam
        )
        {
          // Resets the list and adds one named value per AttributeSource member. This matches the
          // numbered list in the parameter description.
          attributesSourceParam.ClearNamedValues();
          attributesSourceParam.AddNamedValue(@"By Output Layers", (int)ClippingDrawingSettings.AttributeSource.OutputLayers);
          attributesSourceParam.AddNamedValue(@"By Source Layers", (int)ClippingDrawingSettings.AttributeSource.SourceLayers);
          attributesSourceParam.AddNamedValue(@"By Input Objects", (int)ClippingDrawingSettings.AttributeSource.InputObjects);
        }
      }
    }

    /// <summary>
    /// Reads the inputs, validates the two enum overrides, merges the given overrides into
    /// attributes, converts them back into settings, and outputs the result with its fields. Any
    /// error return leaves the outputs unset for this solve.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Input
      var i = 0;
      // If the read of the settings input reports failure, the solve ends here. Otherwise settings
      // may still be null, which the later code allows for.
      if (!TryGetData(DA, inputs[i++].Param.Name, out ClippingDrawingSettings settings)) return;
      // From here the return values are ignored. Each override is a nullable out value, and a null
      // means that field should be left as it was.
      TryGetData(DA, inputs[i++].Param.Name, out ClippingDrawingSettings.AttributeSource? attributesSource);
      TryGetData(DA, inputs[i++].Param.Name, out SectionLabelStyle? labelStyle);
      TryGetData(DA, inputs[i++].Param.Name, out bool? sectionHatch);
      TryGetData(DA, inputs[i++].Param.Name, out bool? sectionSurface);
      TryGetData(DA, inputs[i++].Param.Name, out bool? background);
      TryGetData(DA, inputs[i++].Param.Name, out bool? tangents);
      TryGetData(DA, inputs[i++].Param.Name, out bool? hidden);
      TryGetData(DA, inputs[i++].Param.Name, out bool? silhouette);
      TryGetData(DA, inputs[i++].Param.Name, out bool? annotations);
      TryGetData(DA, inputs[i++].Param.Name, out bool? dimensions);
      TryGetData(DA, inputs[i++].Param.Name, out bool? leaders);
      TryGetData(DA, inputs[i++].Param.Name, out bool? text);
      TryGetData(DA, inputs[i++].Param.Name, out bool? dots);

      // If AnyHasValue returns false, no attributes are built and the incoming settings pass
      // straight through to the outputs. When that settings value is also null, nothing is output
      // at all.
      if (AnyHasValue(attributesSource, labelStyle, sectionHatch, sectionSurface, background, tangents, hidden, silhouette, annotations, dimensions, leaders, text, dots))
      {
        // The integer input can carry any number, so it is checked against the defined members.
        // IsDefined receives the boxed underlying enum value, so an undefined number such as 7
        // triggers the error. The check runs before any attributes are touched.
        if (labelStyle.HasValue && !Enum.IsDefined(typeof(SectionLabelStyle), labelStyle))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{labelStyle}' is not a valid label style value");
          return;
        }

        // Applies the same guard to the attributes source. Either failure stops the solve before
        // any outputs are written.
        if (attributesSource.HasValue && !Enum.IsDefined(typeof(ClippingDrawingSettings.AttributeSource), attributesSource))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{attributesSource}' is not a valid attributes source value");
          return;
        }

        // Start with previous settings or empty attributes
        var attrib = settings?.ToAttributes() ?? new ClippingDrawingSettings.Attributes();

        // Update the attributes with the specified parameters
        if (attributesSource.HasValue)
          attrib.AttributesSource = attributesSource;

        // Each override below is assigned only when given, so unwired fields keep whatever the
        // starting attributes held. For example, incoming settings with Hidden true plus a single
        // Tangents input of false give a result with Hidden true and Tangents false.
        if (labelStyle.HasValue)
          attrib.LabelStyle = labelStyle;

        // Each boolean override follows the same rule: a value replaces the field and a null
        // leaves it alone.
        if (sectionHatch.HasValue)
          attrib.SectionHatch = sectionHatch;

        if (sectionSurface.HasValue)
          attrib.SectionSurface = sectionSurface;

        if (background.HasValue)
          attrib.Background = background;

        if (tangents.HasValue)
          attrib.Tangents = tangents;

        // The checks are independent, so their order does not matter. Only the presence of a value
        // decides whether a field changes.
        if (hidden.HasValue)
          attrib.Hidden = hidden;

        if (silhouette.HasValue)
          attrib.Silhouette = silhouette;

        if (annotations.HasValue)
          attrib.Annotations = annotations;

        if (dimensions.HasValue)
          attrib.Dimensions = dimensions;

        if (leaders.HasValue)
          attrib.Leaders = leaders;

        if (text.HasValue)
          attrib.Text = text;

        // Dots is the last override. After it, the attributes are converted back with ToModelData
        // and cast using "as", which yields null if the result is not ClippingDrawingSettings.
        if (dots.HasValue)
          attrib.Dots = dots;

        // Update the settings
        settings = attrib.ToModelData() as ClippingDrawingSettings;
      }

      // This matches only a non-null value, which covers both a failed "as" cast and a null
      // settings input with no overrides. In either case no outputs are set.
      if (settings is { })
      {
        // Output
        var o = 0;
        // The running index must walk the outputs table in the same order used here. Each value is
        // wrapped in a lambda before it is handed to TrySetData.
        TrySetData(DA, outputs[o++].Param.Name, () => settings);
        // The remaining outputs expose each field of the final settings. Fields that were not
        // overridden show the values carried over from the input or the defaults of the new
        // attributes.
        TrySetData(DA, outputs[o++].Param.Name, () => settings.AttributesSource);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.LabelStyle);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.SectionHatch);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.SectionSurface);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Background);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Tangents);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Hidden);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Silhouette);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Annotations);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Dimensions);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Leaders);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Text);
        TrySetData(DA, outputs[o++].Param.Name, () => settings.Dots);
      }
    }
    #endregion
  }
}
