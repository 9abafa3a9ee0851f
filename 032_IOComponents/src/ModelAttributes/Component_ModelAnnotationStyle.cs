/*
 * Builds, edits or takes apart a Rhino model annotation style inside a Grasshopper definition. Two
 * static parameter tables describe the inputs and outputs, and SolveInstance reads and writes
 * values by walking those tables by position, so the order of each table must match the order of
 * its reads or writes. The attributes of a supplied style, or a default attribute set when no
 * style is given, are overwritten field by field from whichever optional inputs carry data and
 * then turned back into a new style. Each property of the resulting style is then sent to its own
 * output.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Inputs and outputs mirror each other, so the same style can be edited on the way in and read
    /// back property by property on the way out.
    /// </summary>
    public class Component_ModelAnnotationStyle : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these entries by position with a running index, so inserting,
        /// removing or reordering an entry shifts every later read. The first entry, marked
        /// Binding, is the style to start from; the rest are Primary overrides, and every entry is
        /// optional.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition
            (
                new Param_ModelAnnotationStyle{Name ="Annotation Style", NickName = "As", Description = "The Rhino model annotation style.", Optional = true},
                ParamRelevance.Binding
            ),
            new ParamDefinition
            (
                new Param_String{Name = "Name", NickName = "N", Description = "Annotation Style Name", Optional = true },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number{Name = "Scale", NickName = "Scale", Description = "Model space scale", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationTextSettings{Name = "Text Settings", NickName = "Ts", Description = "Text Settings", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationDimensionSettings{Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationArrowSettings{Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationUnitsSettings{Name = "Units Settings", NickName = "Us", Description = "Units Settings", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationLeaderSettings{Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings", Optional = true},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationToleranceSettings{Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance Settings", Optional = true},
                ParamRelevance.Primary
            )
        };

        /// <summary>
        /// Kept in the same order as the inputs; the first entry carries the whole style and each
        /// later entry exposes a single property of it.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition
            (
                new Param_ModelAnnotationStyle{Name="Annotation Style", NickName = "As", Description = "The Rhino model annotation style."},
                ParamRelevance.Binding
                ),
            new ParamDefinition
            (
                new Param_String{Name = "Name", NickName = "N", Description = "Annotation Style Name"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number{Name = "Scale", NickName = "Scale", Description = "Model space scale"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationTextSettings{Name = "Text Settings", NickName = "Ts", Description = "Text Settings"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationDimensionSettings{Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationArrowSettings{Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationUnitsSettings{Name = "Units Settings", NickName = "Us", Description = "Units Settings"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationLeaderSettings{Name = "Leader Settings", NickName = "Ls", Description = "Leader Settings"},
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationToleranceSettings{Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance Settings"},
                ParamRelevance.Primary
            )
        };

        public override GH_Exposure Exposure
        {
            // Places the component in the secondary group of its panel.
            get { return GH_Exposure.secondary; }
        }

        /// <summary>
        /// Identifies the component in saved definitions, so the value must not change once files
        /// refer to it.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{62f8596e-ad64-4012-91d4-9fde13b96442}"); }
        }

        protected override Bitmap Icon
        {
            get { return UIUtility.LoadSVG("AnnotationStyleAttribute"); }
        }

        /// <summary>
        /// Passes the category from ModuleOptions and the Annotations subcategory; name, nickname
        /// and description all use the same text.
        /// </summary>
        public Component_ModelAnnotationStyle()
          : base("Annotation Style", "Annotation Style",
            "Annotation Style",
            ModuleOptions.ComponentsCategory, "Annotations")
        { }

        /// <summary>
        /// Hands the static tables to the base class in place of per-instance parameter lists.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running index into inputs; each read below advances it, so the reads must stay in
            // table order.
            int e = 0;
            // Only the style and name reads end solving when TryGetData returns false; the later
            // reads ignore the result, so an unset override stays null and leaves its property
            // untouched.
            if (!TryGetData(DA, inputs[e++].Param.Name, out ModelAnnotationStyle As)) return;
            if (!TryGetData(DA, inputs[e++].Param.Name, out string iName)) return;
            TryGetData(DA, inputs[e++].Param.Name, out double? iScale);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationTextSettings iTextSettings);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationDimensionSettings iDimensionSettings);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationArrowSettings iArrowSettings);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationUnitsSettings iUnitsSettings);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationLeaderSettings iLeaderSettings);
            TryGetData(DA, inputs[e++].Param.Name, out AnnotationToleranceSettings iToleranceSettings);

            // A result style is offered only when something names it, either an incoming style or
            // a name. For example, wiring only Scale leaves valid false.
            var valid = As != null || iName != null;

            // With only the binding input present, the style passes through unchanged and the
            // outputs just take it apart.
            if (Params.Input.Count > 1)
            {
                // The remark appears only when nothing names the style but at least one input has
                // a connected source, meaning overrides were wired without a style or a name.
                if (!valid && Params.Input.Sum(x => x.SourceCount) > 0) AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Assign a text to 'Name' input in order to create a new annotation style.");
                // An invalid name ends solving with an error before any output is set.
                if (iName != null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(iName))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{iName}' is not a valid annotation style name.");
                    return;
                }
                // Starting from the incoming style's attributes means any override left unset
                // keeps the incoming value; without a style, the default attribute set is the
                // base.
                var attributes = As?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                // Each override applies only when its input produced a value. For example, an
                // incoming style with DimensionScale 1 and a Scale input of 2 yields a new style
                // with scale 2 and every other setting carried over from the incoming style.
                if (iName != null) attributes.Name = iName;
                if (iScale != null) attributes.DimensionScale = iScale;
                if (iTextSettings != null) attributes.TextSettings = iTextSettings;
                if (iDimensionSettings != null) attributes.DimensionSettings = iDimensionSettings;
                if (iArrowSettings != null) attributes.ArrowSettings = iArrowSettings;
                if (iUnitsSettings != null) attributes.UnitsSettings = iUnitsSettings;
                if (iLeaderSettings != null) attributes.LeaderSettings = iLeaderSettings;
                if (iToleranceSettings != null) attributes.ToleranceSettings = iToleranceSettings;

                // The rebuilt style replaces As, so the outputs below describe the edited style,
                // not the input.
                As = attributes.ToModelData() as ModelAnnotationStyle;
            }

            int o = 0;
            // The whole style is withheld unless valid, but the property outputs below read As
            // regardless. So when overrides are wired without a style or a name, they still report
            // the properties of the style built from the defaults and those overrides.
            TrySetData(DA, outputs[o++].Param.Name, () => valid ? As : null);
            // Null-conditional access means every property output is null when As is null.
            TrySetData(DA, outputs[o++].Param.Name, () => As?.Name);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.DimensionScale);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.TextSettings);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.DimensionSettings);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.ArrowSettings);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.UnitsSettings);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.LeaderSettings);
            TrySetData(DA, outputs[o++].Param.Name, () => As?.ToleranceSettings);
        }
    }
}
