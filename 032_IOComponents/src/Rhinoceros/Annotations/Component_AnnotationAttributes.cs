/*
 * A Grasshopper component that takes an annotation, optionally applies a new annotation style and
 * a set of override settings, and outputs the resulting annotation along with its style and
 * override values. SolveInstance first unpacks the geometric input into an annotation. It then
 * reads each optional input using a running index, so the read order must match the order of the
 * inputs array. The annotation is copied and changed only when at least one optional input arrives
 * non-null; otherwise the original passes through as it is. The outputs are then written from the
 * result, following the order of the outputs array.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using System;
using System.Drawing;
using Types = Grasshopper.Rhinoceros.Annotations;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public class Component_AnnotationAttributes : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{55fb8124-766b-4d36-935a-ebb182d867dc}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("AssignDimensionStyle");

        public Component_AnnotationAttributes()
          : base("Annotation Style Overrides", "A-Style",
              "Get-Set annotation style and overridden attributes",
              ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        #region inputs/outputs
        /// <summary>
        /// Position matters here, because SolveInstance reads these by index with i++ rather than
        /// by name lookup alone. Reordering, inserting or removing an entry requires the same
        /// change to the sequence of TryGetData calls.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Geometry { Name = "Annotation", NickName = "A", Description = "The annotation" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ModelAnnotationStyle { Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Number { Name = "Model Scale", NickName = "Ms", Description = "Model space scale", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Un", Description = "Units settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationLeaderSettings { Name = "Leader Settings", NickName = "Le", Description = "Leader settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance settings overrides applied to the annotation", Optional = true }, ParamRelevance.Primary),
        };
        protected override ParamDefinition[] Inputs => inputs;

        /// <summary>
        /// This list mirrors the inputs one for one and is written in the same positional order at
        /// the end of SolveInstance. None of these outputs is optional, since every one is filled
        /// from the resulting annotation.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Geometry { Name = "Annotation", NickName = "A", Description = "The annotation" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ModelAnnotationStyle { Name = "Style", NickName = "As", Description = "The annotation style." }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Number { Name = "Model Scale", NickName = "Ms", Description = "Model space scale" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text settings overrides applied to the annotation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension settings overrides applied to the annotation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow settings overrides applied to the annotation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Un", Description = "Units settings overrides applied to the annotation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationLeaderSettings { Name = "Leader Settings", NickName = "Le", Description = "Leader settings overrides applied to the annotation" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance settings overrides applied to the annotation" }, ParamRelevance.Primary),
        };
        protected override ParamDefinition[] Outputs => outputs;
        #endregion

        /// <summary>
        /// Works in three steps: unpack the annotation, merge any supplied style and overrides into
        /// a copy, then report the result field by field.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int i = 0;

            // If the annotation input is missing or cannot be read, the method returns before
            // setting any outputs.
            if (!TryGetData(DA, inputs[i++].Param.Name, out IGH_GeometricGoo anAnyG)) return;
            // Tries three routes in turn, stopping at the first that works: a direct type test,
            // the goo's own CastTo, and converting its script variable when that is a Rhino
            // AnnotationBase. The assignment inside the last clause sets anUnpackedAnnotation only
            // on that route.
            if (!(anAnyG is GH_AnnotationBase anUnpackedAnnotation) &&
                !anAnyG.CastTo(out anUnpackedAnnotation) &&
                !(anAnyG.ScriptVariable() is Rhino.Geometry.AnnotationBase aScriptBase &&
                (anUnpackedAnnotation = GH_Convert.ToGeometricGoo(aScriptBase) as GH_AnnotationBase) != null))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {anAnyG.TypeName} to Annotation.");
                return;
            }

            // The |= operator always evaluates its right side, so every TryGetData runs and i
            // advances once per input. With || the first true result would skip the remaining
            // reads and leave those values unread.
            bool isDirty = false;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out ModelAnnotationStyle aStyle) && aStyle != null;
            // A nullable double keeps "no scale given" (null) separate from an explicit scale, so
            // a scale of 0 still counts as input.
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out double? aScale) && aScale != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationTextSettings aTextSettings) && aTextSettings != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationDimensionSettings aDimSettings) && aDimSettings != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationArrowSettings aArrowSettings) && aArrowSettings != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationUnitsSettings aUnitsSettings) && aUnitsSettings != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationLeaderSettings aLeader) && aLeader != null;
            isDirty |= TryGetData(DA, inputs[i++].Param.Name, out AnnotationToleranceSettings aTolerance) && aTolerance != null;

            // The copy is made only when something changes, so the incoming annotation object is
            // never modified. When nothing is supplied, the same instance is passed downstream.
            var aResultAnnotation = isDirty ? anUnpackedAnnotation.DuplicateAnnotation() : anUnpackedAnnotation;
            if (isDirty)
            {
                // The copy's ReferenceID is cleared so it does not carry the source annotation's
                // identifier after being changed.
                aResultAnnotation.ReferenceID = System.Guid.Empty;

                // Update Style
                if (aStyle != null) aResultAnnotation.Style = aStyle;

                // Rebuild from attributes
                if (AnyHasValue(aScale, aTextSettings, aDimSettings, aArrowSettings, aUnitsSettings, aLeader, aTolerance))
                {
                    // Starts from the existing overrides of the source annotation, or from empty
                    // attributes if it has none. Each supplied input replaces a single field and
                    // the rest keep their earlier values. For example, if only Arrow Settings is
                    // given, the text, dimension, units, leader, tolerance and scale overrides
                    // stay as they were. A style change on its own never reaches this block,
                    // because aStyle is not part of the AnyHasValue check.
                    var aAttributes = anUnpackedAnnotation.Overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                    // Update attributes
                    if (aScale.HasValue) aAttributes.DimensionScale = aScale.Value;
                    // Each settings object replaces its whole group of overrides rather than being
                    // merged into the existing group.
                    if (aTextSettings != null) aAttributes.TextSettings = aTextSettings;
                    if (aDimSettings != null) aAttributes.DimensionSettings = aDimSettings;
                    if (aArrowSettings != null) aAttributes.ArrowSettings = aArrowSettings;
                    if (aUnitsSettings != null) aAttributes.UnitsSettings = aUnitsSettings;
                    if (aLeader != null) aAttributes.LeaderSettings = aLeader;
                    if (aTolerance != null) aAttributes.ToleranceSettings = aTolerance;

                    // Update result annotation
                    aResultAnnotation.Overrides = aAttributes;
                }
            }

            // The counter is reset so it can walk the outputs array in declaration order.
            i = 0;
            // Output results
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation);
            // Reports the style on the result, which is either the newly assigned style or the one
            // the annotation already had.
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Style);
            // The override outputs are read from the result annotation, not from the inputs. They
            // therefore show the merged values, including overrides the source annotation already
            // carried but that were not supplied here.
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.DimensionScale);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.TextSettings);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.DimensionSettings);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.ArrowSettings);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.UnitsSettings);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.LeaderSettings);
            TrySetData(DA, outputs[i++].Param.Name, () => aResultAnnotation.Overrides.ToleranceSettings);
        }
    }
}
