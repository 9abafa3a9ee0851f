/*
 * Reports the effective annotation settings of a Grasshopper annotation. SolveInstance converts
 * the single geometry input to a GH_AnnotationBase, duplicates it, and folds its style's values
 * into its overrides. The style's dimension scale and each of its settings groups replace the
 * matching override values, while groups the style lacks keep what the overrides already held. The
 * resulting annotation, its style and each override group are then written to the outputs in the
 * order the static outputs array declares them.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public class Component_AnnotationEffectiveSettings : ZuiComponent
    {
        /// <summary>
        /// The input's Name doubles as the key TryGetData uses to read it.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Geometry
            {
                Name = "Annotation",
                NickName = "A",
                Description = "Annotation"
            })
        };

        /// <summary>
        /// SolveInstance fills these by a running index, so their order must match the order of its
        /// TrySetData calls. Only the first output is marked Binding; the rest are Primary.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Geometry
            {
                Name = "Annotation",
                NickName = "A",
                Description = "Annotation with effective attributes"
            }, ParamRelevance.Binding),

            new ParamDefinition(new Param_ModelAnnotationStyle
            {
                Name = "Style",
                NickName = "As",
                Description = "The annotation style."
            }, ParamRelevance.Primary),  

            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number
            {
                Name = "Model Scale",
                NickName = "Ms",
                Description = "Model space scale"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationTextSettings
            {
                Name = "Text Settings",
                NickName = "Te",
                Description = "Text settings overrides applied to the annotation"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationDimensionSettings
            {
                Name = "Dimension Settings",
                NickName = "Di",
                Description = "Dimension settings overrides applied to the annotation"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "Ar",
                Description = "Arrow settings overrides applied to the annotation"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationUnitsSettings
            {
                Name = "Units Settings",
                NickName = "Un",
                Description = "Units settings overrides applied to the annotation"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationLeaderSettings
            {
                Name = "Leader Settings",
                NickName = "Le",
                Description = "Leader settings overrides applied to the annotation"
            }, ParamRelevance.Primary),

            new ParamDefinition(new Param_AnnotationToleranceSettings
            {
                Name = "Tolerance Settings",
                NickName = "To",
                Description = "Tolerance settings overrides applied to the annotation"
            }, ParamRelevance.Primary)

        };

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("04F385CD-BAA4-4CAF-975D-612C6527B1F4");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.AnnotationEffectiveSettings_24x24;

        public Component_AnnotationEffectiveSettings() : base("Effective Annotation Settings", "Effective AS", "Compute the annotation's effective settings.", ModuleOptions.ComponentsCategory, ModuleOptions.AnnotationsSubcategory) { }

        /// <summary>
        /// Both arrays are static, so every instance of the component shares the same definitions.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Nothing is output when the input cannot be read.
            if (!TryGetData(DA, inputs[0].Param.Name, out IGH_GeometricGoo geometry)) { return; }

            // Three routes are tried in turn: the goo is already an annotation, it can cast to
            // one, or its script value is a Rhino AnnotationBase that GH_Convert wraps again.
            if (geometry is GH_AnnotationBase annotation ||
                geometry.CastTo(out annotation) ||
                (geometry.ScriptVariable() is AnnotationBase a && (annotation = GH_Convert.ToGeometricGoo(a) as GH_AnnotationBase) != null))
            {
                // With reset set true, the component works on a duplicate, so the input annotation
                // is left unchanged.
                var reset = true;

                // Each value is null when the annotation has no style, and the null-conditional
                // reads carry that null through.
                var style = annotation.Style;
                var dimensionScale = style?.DimensionScale;
                var text = style?.TextSettings;
                var dimension = style?.DimensionSettings;
                var arrow = style?.ArrowSettings; 
                var units = style?.UnitsSettings; 
                var leader = style?.LeaderSettings; 
                var tolerance = style?.ToleranceSettings;

                var output = reset ? annotation.DuplicateAnnotation() : annotation;

                if (reset)
                {
                    // Clearing the reference id detaches the duplicate from any document object
                    // the input pointed to.
                    output.ReferenceID = Guid.Empty;

                    if (style is object)
                    {
                        output.Style = style;
                    }

                    // The overrides are rebuilt only when AnyHasValue finds a value among the
                    // seven read from the style.
                    if (AnyHasValue(dimensionScale, text, dimension, arrow, units, leader, tolerance))
                    {
                        // The existing overrides are the base, or a fresh attribute set when there
                        // are none. For example, a style with text settings but no leader settings
                        // yields the style's text settings and the earlier leader override.
                        var attributes = annotation.Overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                        if (dimensionScale.HasValue) { attributes.DimensionScale = dimensionScale.Value; }
                        if (text is object) { attributes.TextSettings = text; }
                        if (dimension is object) { attributes.DimensionSettings = dimension; }
                        if (arrow is object) { attributes.ArrowSettings = arrow; }
                        if (units is object) { attributes.UnitsSettings = units; }
                        if (leader is object) { attributes.LeaderSettings = leader; }
                        if (tolerance is object) { attributes.ToleranceSettings = tolerance; }

                        output.Overrides = attributes;
                    }
                }

                var index = 0;
                // Values are passed to TrySetData as delegates, and index advances once per call
                // to match the outputs array.
                TrySetData(DA, outputs[index++].Param.Name, () => output);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Style);

                // These read the overrides built above, not the style.
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.DimensionScale);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.TextSettings);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.DimensionSettings);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.ArrowSettings);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.UnitsSettings);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.LeaderSettings);
                TrySetData(DA, outputs[index++].Param.Name, () => output.Overrides.ToleranceSettings);
            }
            else
            {
                // Reached when no conversion route yields an annotation; the message names the
                // incoming type.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {geometry.TypeName} to Annotation.");
            }
        }
    }
}
