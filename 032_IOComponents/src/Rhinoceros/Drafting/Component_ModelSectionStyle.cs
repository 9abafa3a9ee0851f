/*
 * Builds, modifies or takes apart a Rhino model section style as a Grasshopper component. An
 * optional existing style and up to sixteen optional property inputs are read in a fixed order. If
 * any property input carries a value, the style's attributes (or fresh defaults when no style is
 * given) are copied, each supplied property is overwritten, and the result is turned back into
 * model data. Otherwise the incoming style passes through unchanged. The final style and each of
 * its properties are then written to matching outputs. VariableParameterMaintenance separately
 * attaches preset choices to several inputs, finding them by name.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

using Rhino.DocObjects;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;

namespace IOComponents.Rhinoceros.Drafting
{
  /// <summary>
  /// The base class takes the parameter lists from the Inputs and Outputs arrays below. It also
  /// supplies the TryGetData, TrySetData, TryGetRadians, TrySetRadians and AnyHasValue helpers that
  /// SolveInstance relies on.
  /// </summary>
  public class Component_ModelSectionStyle : ZuiComponent
  {
    // In the constructor of the Component, we define the Name, NickName, Description, SubCategory,
    // and Category under which this Component should appear in the Grasshopper panel.
    public Component_ModelSectionStyle() : base("Model Section Style", "Section Style", "Model Section Style", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
    {
    }

    /// <summary>
    /// Both Inputs and this array's entries are used by position in SolveInstance, which reads
    /// inputs[0], inputs[1] and so on. Inserting, removing or reordering an entry here shifts every
    /// later read onto the wrong parameter name.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    /// <summary>
    /// The array is static and readonly, so every component instance returns the same definitions.
    /// Only the section style entry is tagged Binding, and the print width and print colour entries
    /// are tagged Secondary. What each relevance changes is decided in the base class. The integer
    /// descriptions embed each enum member's cast value, so the listed numbers follow the enum
    /// rather than being typed by hand.
    /// </summary>
    readonly static ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelSectionStyle
      {
        Name = "Section Style",
        NickName = "Ss",
        Description = "The Rhino model section style",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the section style",
        Optional = true
      }),
      new ParamDefinition(new Param_ModelHatchPattern
      {
        Name = "Hatch Pattern",
        NickName = "P",
        Description = "Hatch pattern style",
        Optional = true
      }),
      new ParamDefinition(new Param_Number
      {
        Name = "Pattern Rotation",
        NickName = "Pr",
        Description = "Pattern rotation",
        Optional = true,
        AngleParameter = true,
        UseDegrees = true
      }),
      new ParamDefinition(new Param_Number
      {
        Name = "Pattern Scale",
        NickName = "Ps",
        Description = "Pattern scale",
        Optional = true
      }),
      new ParamDefinition(new Param_ModelLineWidth
      {
        Name = "Pattern Print Width",
        NickName = "Ppw",
        Description = "Pattern print width",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Colour
      {
        Name = "Pattern Colour",
        NickName = "Pc",
        Description = "Pattern colour",
        Optional = true
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Pattern Print Colour",
        NickName = "Ppc",
        Description = "Pattern print colour",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Background Fill Mode",
        NickName = "Fm",
        Description = "Background fill mode:\r\n" +
                      $"{(int)SectionBackgroundFillMode.None}) None\r\n" +
                      $"{(int)SectionBackgroundFillMode.Viewport}) Viewport\r\n" +
                      $"{(int)SectionBackgroundFillMode.SolidColor}) Solid Color",
        Optional = true
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Background Colour",
        NickName = "Bc",
        Description = "Background colour",
        Optional = true
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Background Print Colour",
        NickName = "Bpc",
        Description = "Background print colour",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Show Boundary",
        NickName = "Sb",
        Description = "Show the section boundary line",
        Optional = true
      }),
      new ParamDefinition(new Param_ModelLinetype
      {
        Name = "Boundary Linetype",
        NickName = "Bl",
        Description = "Boundary linetype",
        Optional = true
      }),
      new ParamDefinition(new Param_ModelLineWidth
      {
        Name = "Boundary Print Width",
        NickName = "Bpw",
        Description = "Boundary print width",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Colour
      {
        Name = "Boundary Colour",
        NickName = "Bc",
        Description = "Boundary colour",
        Optional = true
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Boundary Print Colour",
        NickName = "Bpc",
        Description = "Boundary print colour",
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Fill Rule",
        NickName = "Fr",
        Description = "Object Section Fill Rule:\r\n" +
                      $"{(int)ObjectSectionFillRule.ClosedCurves}) Closed Curves\r\n" +
                      $"{(int)ObjectSectionFillRule.SolidObjects}) Solid Objects",
        Optional = true
      })
    };

    /// <summary>
    /// Mirrors the inputs list entry for entry, but without Optional. SolveInstance writes outputs
    /// by an incrementing index, so this order must match the order of the TrySetData calls.
    /// </summary>
    protected override ParamDefinition[] Outputs => outputs;
    readonly static ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelSectionStyle
      {
        Name = "Section Style",
        NickName = "Ss",
        Description = "The Rhino model section style"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "The name of the section style"
      }),
      new ParamDefinition(new Param_ModelHatchPattern
      {
        Name = "Hatch Pattern",
        NickName = "P",
        Description = "Hatch pattern style"
      }),
      new ParamDefinition(new Param_Number
      {
        Name = "Pattern Rotation",
        NickName = "Pr",
        Description = "Pattern rotation",
        AngleParameter = true,
        UseDegrees = true
      }),
      new ParamDefinition(new Param_Number
      {
        Name = "Pattern Scale",
        NickName = "Ps",
        Description = "Pattern scale"
      }),
      new ParamDefinition(new Param_ModelLineWidth
      {
        Name = "Pattern Print Width",
        NickName = "Ppw",
        Description = "Pattern print width"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Colour
      {
        Name = "Pattern Colour",
        NickName = "Pc",
        Description = "Pattern colour"
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Pattern Print Colour",
        NickName = "Ppc",
        Description = "Pattern print colour"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Background Fill Mode",
        NickName = "Fm",
        Description = "Background fill mode:\r\n" +
                      $"{(int)SectionBackgroundFillMode.None}) None\r\n" +
                      $"{(int)SectionBackgroundFillMode.Viewport}) Viewport\r\n" +
                      $"{(int)SectionBackgroundFillMode.SolidColor}) Solid Color"
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Background Colour",
        NickName = "Bc",
        Description = "Background colour"
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Background Print Colour",
        NickName = "Bpc",
        Description = "Background print colour"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Show Boundary",
        NickName = "Sb",
        Description = "Show the section boundary line"
      }),
      new ParamDefinition(new Param_ModelLinetype
      {
        Name = "Boundary Linetype",
        NickName = "Bl",
        Description = "Boundary linetype"
      }),
      new ParamDefinition(new Param_ModelLineWidth
      {
        Name = "Boundary Print Width",
        NickName = "Bpw",
        Description = "Boundary print width"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Colour
      {
        Name = "Boundary Colour",
        NickName = "Bc",
        Description = "Boundary colour"
      }),
      new ParamDefinition(new Param_Colour
      {
        Name = "Boundary Print Colour",
        NickName = "Bpc",
        Description = "Boundary print colour"
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Fill Rule",
        NickName = "Fr",
        Description = "Object Section Fill Rule:\r\n" +
                      $"{(int)ObjectSectionFillRule.ClosedCurves}) Closed Curves\r\n" +
                      $"{(int)ObjectSectionFillRule.SolidObjects}) Solid Objects"
      })
    };

    /// <summary>
    /// Runs after the base maintenance and then decorates individual input parameters. Each one is
    /// looked up by its Name string rather than by position, so renaming an entry in the inputs
    /// array makes IndexOfInputParam return -1 and that preset block is silently skipped.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // The type pattern guards against the name resolving to a parameter of another kind. In that
      // case the named values are not touched.
      var hatchModeIndex = Params.IndexOfInputParam("Background Fill Mode");
      if (hatchModeIndex >= 0 && Params.Input[hatchModeIndex] is Param_Integer hatchModeParameter)
      {
        // The existing named values are cleared before the three modes are added. Without this,
        // each maintenance pass would append duplicate entries to the same parameter.
        hatchModeParameter.ClearNamedValues();
        hatchModeParameter.AddNamedValue("None", (int)SectionBackgroundFillMode.None);
        hatchModeParameter.AddNamedValue("Viewport", (int)SectionBackgroundFillMode.Viewport);
        hatchModeParameter.AddNamedValue("Solid Color", (int)SectionBackgroundFillMode.SolidColor);
      }

      // Works the same way as the fill mode block, offering the two fill rule members as named
      // integer choices.
      var fillRuleIndex = Params.IndexOfInputParam("Fill Rule");
      if (fillRuleIndex >= 0 && Params.Input[fillRuleIndex] is Param_Integer fillRuleParameter)
      {
        fillRuleParameter.ClearNamedValues();
        fillRuleParameter.AddNamedValue("Closed Curves", (int)ObjectSectionFillRule.ClosedCurves);
        fillRuleParameter.AddNamedValue("Solid Objects", (int)ObjectSectionFillRule.SolidObjects);
      }

      // Unlike the named-value blocks, this assigns a whole new array, replacing any earlier list.
      // No clearing step is needed here.
      var lineWidthIndex = Params.IndexOfInputParam("Boundary Print Width");
      if (lineWidthIndex >= 0 && Params.Input[lineWidthIndex] is Param_ModelLineWidth lineWidthParameter)
        lineWidthParameter.Values = new ModelLineWidth[]
        {
          new ModelLineWidth(-10.0), new ModelLineWidth(0.0), new ModelLineWidth(0.0001),
          new ModelLineWidth(0.13), new ModelLineWidth(0.18), new ModelLineWidth(0.25),
          new ModelLineWidth(0.3), new ModelLineWidth(0.35), new ModelLineWidth(0.5),
          new ModelLineWidth(0.6), new ModelLineWidth(0.7), new ModelLineWidth(0.8),
          new ModelLineWidth(0.9), new ModelLineWidth(1.0), new ModelLineWidth(1.2),
          new ModelLineWidth(1.4), new ModelLineWidth(2.0), new ModelLineWidth(-1.0)
        };

      // Assigns the same eighteen-entry width list used for the boundary print width, in the same
      // order. Editing one list without the other makes the two inputs offer different presets.
      var patternWidthIndex = Params.IndexOfInputParam("Pattern Print Width");
      if (patternWidthIndex >= 0 && Params.Input[patternWidthIndex] is Param_ModelLineWidth patternWidthParameter)
        patternWidthParameter.Values = new ModelLineWidth[]
        {
          new ModelLineWidth(-10.0), new ModelLineWidth(0.0), new ModelLineWidth(0.0001),
          new ModelLineWidth(0.13), new ModelLineWidth(0.18), new ModelLineWidth(0.25),
          new ModelLineWidth(0.3), new ModelLineWidth(0.35), new ModelLineWidth(0.5),
          new ModelLineWidth(0.6), new ModelLineWidth(0.7), new ModelLineWidth(0.8),
          new ModelLineWidth(0.9), new ModelLineWidth(1.0), new ModelLineWidth(1.2),
          new ModelLineWidth(1.4), new ModelLineWidth(2.0), new ModelLineWidth(-1.0)
        };

      // The colour inputs get one preset, labelled "By Object", whose value is
      // ModelColors.ColorNone.
      var patternColorIndex = Params.IndexOfInputParam("Pattern Colour");
      if (patternColorIndex >= 0 && Params.Input[patternColorIndex] is Param_Colour patternColorParameter)
      {
        patternColorParameter.ClearNamedValues();
        patternColorParameter.AddNamedValue("By Object", ModelColors.ColorNone);
      }

      // Same single preset as the pattern colour, applied to the pattern print colour input.
      var patternPrintColorIndex = Params.IndexOfInputParam("Pattern Print Colour");
      if (patternPrintColorIndex >= 0 && Params.Input[patternPrintColorIndex] is Param_Colour patternPrintColorParameter)
      {
        patternPrintColorParameter.ClearNamedValues();
        patternPrintColorParameter.AddNamedValue("By Object", ModelColors.ColorNone);
      }

      // Same single preset as the pattern colours, applied to the boundary colour input.
      var colorIndex = Params.IndexOfInputParam("Boundary Colour");
      if (colorIndex >= 0 && Params.Input[colorIndex] is Param_Colour colorParameter)
      {
        colorParameter.ClearNamedValues();
        colorParameter.AddNamedValue("By Object", ModelColors.ColorNone);
      }

      // Same single preset, applied to the boundary print colour input. Background colours get no
      // preset because no block here looks them up.
      var printColorIndex = Params.IndexOfInputParam("Boundary Print Colour");
      if (printColorIndex >= 0 && Params.Input[printColorIndex] is Param_Colour printColorParameter)
      {
        printColorParameter.ClearNamedValues();
        printColorParameter.AddNamedValue("By Object", ModelColors.ColorNone);
      }
    }

    /// <summary>
    /// If any TryGetData or TryGetRadians call returns false, the method returns at once and sets
    /// no outputs. Unconnected optional inputs come back as null values, which later mean "leave
    /// this property as it is".
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read post-increments this index, so the Nth call reads inputs[N]. The sequence of out
      // types must line up with the parameter types declared in the inputs array.
      var input = 0;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ModelSectionStyle sectionStyle)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out string name)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ModelHatchPattern hatchPattern)) return;
      // Rotation is read with TryGetRadians rather than TryGetData, matching the AngleParameter
      // and UseDegrees settings on that input. The output side mirrors this with TrySetRadians.
      if (!TryGetRadians(DA, inputs[input++].Param.Name, out double? hatchRotation)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out double? hatchScale)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ModelLineWidth hatchWidth)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? hatchColor)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? hatchPrintColor)) return;
      // The integer supplied on the fill mode input is received here as a nullable
      // SectionBackgroundFillMode. The fill rule at the end of the list is received the same way.
      if (!TryGetData(DA, inputs[input++].Param.Name, out SectionBackgroundFillMode? backgroundFill)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? backgroundFillColor)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? backgroundFillPrintColor)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out bool? isBoundaryVisible)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ModelLinetype boundaryLinetype)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ModelLineWidth boundaryLineWeight)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? boundaryColor)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out Color? boundaryPrintColor)) return;
      if (!TryGetData(DA, inputs[input++].Param.Name, out ObjectSectionFillRule? fillRule)) return;

      // The section style input is deliberately left out of this check. For example, if only a
      // style is connected, nothing is rebuilt and that style goes straight to the outputs. If
      // only Name "A" is supplied, a default Attributes object gets that name and a new style is
      // made.
      if (AnyHasValue(name, hatchPattern, hatchRotation, hatchScale, hatchWidth, hatchColor, hatchPrintColor,
        backgroundFill, backgroundFillColor, backgroundFillPrintColor, isBoundaryVisible, boundaryLinetype,
        boundaryLineWeight, boundaryColor, boundaryPrintColor, fillRule))
      {
        // Validate the inputs
        if (!string.IsNullOrEmpty(name) && !ModelComponent.IsValidComponentName(name))
        {
          // An invalid non-empty name stops the solve with an error before any attributes are
          // built, so no outputs are set. A null or empty name skips this check.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid section style name.");
          return;
        }

        // Initialize the section style properties
        var newSectionStyle = sectionStyle?.ToAttributes() ?? new ModelSectionStyle.Attributes();

        // Every assignment is guarded by a null check. Inputs left empty keep whatever value the
        // copied attributes already had, either from the incoming style or from the Attributes
        // defaults.
        if (name != null) newSectionStyle.Name = name;
        if (hatchPattern != null) newSectionStyle.HatchPattern = hatchPattern;
        if (hatchRotation != null) newSectionStyle.HatchRotation = hatchRotation;
        if (hatchScale != null) newSectionStyle.HatchScale = hatchScale;
        if (hatchColor != null) newSectionStyle.HatchPatternColor = hatchColor;
        if (hatchPrintColor != null) newSectionStyle.HatchPatternPrintColor = hatchPrintColor;
        // Both line widths are unwrapped through .Value before assignment, while the linetype,
        // pattern and colours are assigned as they are.
        if (hatchWidth != null) newSectionStyle.HatchPatternLineWeight = hatchWidth.Value;
        if (backgroundFill != null) newSectionStyle.BackgroundFillMode = backgroundFill;
        if (backgroundFillColor != null) newSectionStyle.BackgroundFillColor = backgroundFillColor;
        if (backgroundFillPrintColor != null) newSectionStyle.BackgroundFillPrintColor = backgroundFillPrintColor;
        if (isBoundaryVisible != null) newSectionStyle.IsBoundaryVisible = isBoundaryVisible;
        if (boundaryLinetype != null) newSectionStyle.BoundaryLinetype = boundaryLinetype;
        if (boundaryLineWeight != null) newSectionStyle.BoundaryLineWeight = boundaryLineWeight.Value;
        if (boundaryColor != null) newSectionStyle.BoundaryColor = boundaryColor;
        if (boundaryPrintColor != null) newSectionStyle.BoundaryPrintColor = boundaryPrintColor;
        // The attribute setters run in this order, but each one writes a separate property, so
        // their order has no effect on the result.
        if (fillRule != null) newSectionStyle.SectionFillRule = fillRule;

        // Create the section style
        sectionStyle = newSectionStyle.ToModelData() as ModelSectionStyle;
      }

      // The style can still be null at this point. That happens when nothing was connected at all,
      // or when ToModelData returned an object that the as cast could not turn into a
      // ModelSectionStyle. In either case no output is written.
      if (sectionStyle != null)
      {
        // Output the section style parameters
        var output = 0;
        // The output index advances once per call, in step with the outputs array. Each value is
        // handed over as a lambda that reads from the final style, so the outputs show the merged
        // result, not the raw inputs.
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.Name);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.HatchPattern);
        // Written through TrySetRadians, the counterpart of the TryGetRadians read used for this
        // property on input.
        TrySetRadians(DA, outputs[output++].Param.Name, () => sectionStyle.HatchRotation);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.HatchScale);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.HatchPatternLineWeight);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.HatchPatternColor);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.HatchPatternPrintColor);
        // The enum-valued properties, fill mode here and fill rule at the end, go to the
        // Param_Integer outputs declared for them.
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BackgroundFillMode);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BackgroundFillColor);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BackgroundFillPrintColor);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.IsBoundaryVisible);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BoundaryLinetype);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BoundaryLineWeight);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BoundaryColor);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.BoundaryPrintColor);
        TrySetData(DA, outputs[output++].Param.Name, () => sectionStyle.SectionFillRule);
      }
    }

    /// <summary>
    /// Two exposure flags are combined with a bitwise OR: the senary panel section together with
    /// the obscure flag.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper identifies saved instances of the component by this GUID. Changing it means
    /// existing definitions no longer match this class when they are loaded.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{D691190D-91CD-458F-9C74-504B7AEF1AA0}");

    /// <summary>
    /// The 24x24 icon bitmap comes from the project's resources.
    /// </summary>
    protected override Bitmap Icon => Properties.Resources.ModelSectionStyle_24x24;
  }
}
