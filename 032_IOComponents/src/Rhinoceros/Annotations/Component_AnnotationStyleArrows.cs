/*
 * Combines an optional annotation arrow-settings value with up to ten individual arrow properties,
 * then splits the result back out onto eleven outputs. SolveInstance reads the inputs by walking
 * the inputs array in order. Any wired property overrides the matching value from the incoming
 * settings, and a new settings object is built from the merged attributes. The outputs array is
 * walked in the same way, so both static arrays must stay in step with the order of the TryGetData
 * and TrySetData calls.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using static Grasshopper.Rhinoceros.ModelData;
using System;
using System.Drawing;
using ArrowFit = Rhino.DocObjects.DimensionStyle.ArrowFit;


namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Edits an AnnotationArrowSettings value property by property. If no override is wired, the
    /// incoming settings pass through unchanged.
    /// </summary>
    public class Component_AnnotationStyleArrows : ZuiComponent
    {
        #region Overrides

        public override GH_Exposure Exposure => GH_Exposure.quarternary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper identifies a component in saved definitions by this GUID, so changing it
        /// stops existing files from finding this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{169fee80-074f-4b6a-9e60-cde26129d10b}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG("ArrowAttribute");
        #endregion

        #region (De)Constructors

        public Component_AnnotationStyleArrows() : base("Annotation Arrow Settings", "AS-Arrows", "Annotation Style Arrow Settings", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }
        #endregion

        #region I/O

        /// <summary>
        /// Shared by every instance of the component. The position of each entry matters, because
        /// SolveInstance reads them by an incrementing index rather than by lookup. Every input is
        /// optional, so any subset can be wired. The Fit Arrow description uses the D format to
        /// print each ArrowFit member's numeric value, which lists the integers that input accepts.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "Ar",
                Description = "Arrow Settings",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Arrow 1",
                NickName = "A1",
                Description = "Arrow 1",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Arrow 2",
                NickName = "A2",
                Description = "Arrow 2",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Arrow Size",
                NickName = "S",
                Description = "Arrow Size",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Fit Arrow",
                NickName = "Fa",
                Description = $"Fit arrow: \r\n{ArrowFit.Auto:D}) Auto - Display when space permits\r\n{ArrowFit.ForceWithin:D}) Force arrows inside extensions\r\n{ArrowFit.ForceOutside:D}) Force arrows outside extensions",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Dimension Inline",
                NickName = "I",
                Description = "Draw dimension line between extension lines if arrows are outside",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Leader Arrow",
                NickName = "La",
                Description = "Leader Arrow",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Leader Arrow Size",
                NickName = "Ls",
                Description = "Leader Arrow Size",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationClippingArrow
            {
                Name = "Clipping Arrow 1",
                NickName = "Ca1",
                Description = "Clipping Arrow 1",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationClippingArrow
            {
                Name = "Clipping Arrow 2",
                NickName = "Ca2",
                Description = "Clipping Arrow 2",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Clipping Arrow Size",
                NickName = "Cs",
                Description = "Clipping Arrow Size",
                Optional = true
            }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Mirrors the inputs one for one and in the same order, but without Optional, so each
        /// edited property can be read back from the result.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "Ar",
                Description = "Arrow Settings"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Arrow 1",
                NickName = "A1",
                Description = "Arrow 1"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Arrow 2",
                NickName = "A2",
                Description = "Arrow 2"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Arrow Size",
                NickName = "S",
                Description = "Arrow Size"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Fit Arrow",
                NickName = "Fa",
                Description = $"Fit arrow: \r\n{ArrowFit.Auto:D}) Auto - Display when space permits\r\n{ArrowFit.ForceWithin:D}) Force arrows inside extensions\r\n{ArrowFit.ForceOutside:D}) Force arrows outside extensions"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Dimension Inline",
                NickName = "I",
                Description = "Draw dimension line between extension lines if arrows are outside"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationArrow
            {
                Name = "Leader Arrow",
                NickName = "La",
                Description = "Leader Arrow"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Leader Arrow Size",
                NickName = "Ls",
                Description = "Leader Arrow Size"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationClippingArrow
            {
                Name = "Clipping Arrow 1",
                NickName = "Ca1",
                Description = "Clipping Arrow 1"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationClippingArrow
            {
                Name = "Clipping Arrow 2",
                NickName = "Ca2",
                Description = "Clipping Arrow 2"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Clipping Arrow Size",
                NickName = "Cs",
                Description = "Clipping Arrow Size"
            }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Both overrides return the static arrays, so the definitions are not rebuilt per
        /// instance.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The flow is read all inputs, merge any overrides into attributes, rebuild the settings,
        /// then publish the settings and each of its properties.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each i++ moves to the next input definition. Reordering the inputs array without
            // reordering these calls would pair names with the wrong out types.
            var i = 0;
            // Only a failed read of the settings input ends the solve here. A null result is
            // allowed and is handled when the attributes are created below.
            if (!TryGetData(DA, inputs[i++].Param.Name, out AnnotationArrowSettings arrowSettings)) { return; }
            TryGetData(DA, inputs[i++].Param.Name, out AnnotationArrow arrow1);
            TryGetData(DA, inputs[i++].Param.Name, out AnnotationArrow arrow2);
            // The nullable types keep "not supplied" apart from a real value such as 0 or false,
            // so an unwired input never overwrites a stored setting.
            TryGetData(DA, inputs[i++].Param.Name, out double? arrowSize);
            // The Fit Arrow parameter is an integer, but it is received straight as a nullable
            // ArrowFit. Because of this, out-of-range integers can arrive and are checked below.
            TryGetData(DA, inputs[i++].Param.Name, out ArrowFit? fitArrow);
            TryGetData(DA, inputs[i++].Param.Name, out bool? dimensionInline);
            TryGetData(DA, inputs[i++].Param.Name, out AnnotationArrow leaderArrow);
            TryGetData(DA, inputs[i++].Param.Name, out double? leaderArrowSize);
            TryGetData(DA, inputs[i++].Param.Name, out ClippingArrow clippingArrow1);
            TryGetData(DA, inputs[i++].Param.Name, out ClippingArrow clippingArrow2);
            TryGetData(DA, inputs[i++].Param.Name, out double? clippingArrowSize);

            // The merge and rebuild happen only when AnyHasValue returns true for the ten override
            // values. Otherwise arrowSettings stays exactly as read.
            if (AnyHasValue(
                arrow1,
                arrow2,
                arrowSize,
                fitArrow,
                dimensionInline,
                leaderArrow,
                leaderArrowSize,
                clippingArrow1,
                clippingArrow2,
                clippingArrowSize))
            {
                // A cast integer with no matching ArrowFit member passes the type conversion but
                // fails Enum.IsDefined. In that case the component reports an error and returns
                // before any output is set.
                if (fitArrow.HasValue && !Enum.IsDefined(typeof(ArrowFit), fitArrow))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{fitArrow}' is not a valid fit arrow value");
                    return;
                }

                // Overrides are applied on top of the attributes of the incoming settings. When no
                // settings were supplied, they start from a new, empty Attributes instance.
                var attributes = arrowSettings?.ToAttributes() ?? new AnnotationArrowSettings.Attributes();

                // Each property is replaced only when its input carries a value. For example, with
                // just Arrow Size = 2.5 wired, ArrowSize becomes 2.5 and the other nine keep what
                // the incoming settings held.
                if (arrow1 != null) { attributes.Arrow1 = arrow1; }
                if (arrow2 != null) { attributes.Arrow2 = arrow2; }
                if (arrowSize.HasValue) { attributes.ArrowSize = arrowSize; }
                if (fitArrow.HasValue) { attributes.FitArrow = fitArrow; }
                if (dimensionInline.HasValue) { attributes.DimensionInline = dimensionInline; }
                if (leaderArrow != null) { attributes.LeaderArrow = leaderArrow; }
                if (leaderArrowSize.HasValue) { attributes.LeaderArrowSize = leaderArrowSize; }
                if (clippingArrow1 != null) { attributes.ClippingArrow1 = clippingArrow1; }
                if (clippingArrow2 != null) { attributes.ClippingArrow2 = clippingArrow2; }
                if (clippingArrowSize.HasValue) { attributes.ClippingArrowSize = clippingArrowSize; }

                // The as cast yields null if ToModelData returns something other than
                // AnnotationArrowSettings. The check below then skips all outputs.
                arrowSettings = attributes.ToModelData() as AnnotationArrowSettings;
            }

            // This is a null check. It also covers a null settings input with no overrides, which
            // leaves every output unset.
            if (arrowSettings is object)
            {
                // The counter j walks the outputs array in declaration order, matching the
                // property each call reads.
                int j = 0;
                // Each value is passed as a lambda, so the settings property is read inside
                // TrySetData rather than before the call.
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.Arrow1);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.Arrow2);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.ArrowSize);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.FitArrow);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.DimensionInline);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.LeaderArrow);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.LeaderArrowSize);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.ClippingArrow1);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.ClippingArrow2);
                TrySetData(DA, outputs[j++].Param.Name, () => arrowSettings.ClippingArrowSize);
            }
        }
        #endregion
    }
}
