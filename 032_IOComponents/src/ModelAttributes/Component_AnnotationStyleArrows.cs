/*
 * Builds annotation arrow settings for Grasshopper by starting from an optional incoming settings
 * value and overriding each field that has its own input. SolveInstance reads the inputs in the
 * order of the static input definitions, merges them into one attributes object and checks the
 * fit-arrow integer. It then writes the merged object and each of its fields to outputs that
 * mirror the inputs. This lets one component both build and take apart arrow settings.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

using Rhino.DocObjects;

namespace IOComponents.ModelAttributes
{
    public class Component_AnnotationStyleArrows : ZuiComponent
    {
        /// <summary>
        /// Shared by all instances. Their order fixes the parameter layout and also the order in
        /// which SolveInstance reads them by index, so reordering them means reordering the reads.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings", Optional = true }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Arrow 1", NickName = "A1", Description = "Arrow 1", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Arrow 2", NickName = "A2", Description = "Arrow 2", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number() { Name = "Arrow Size", NickName = "S", Description = "Arrow Size", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Integer() { Name = "Fit Arrow", NickName = "Fa", Description = $"Fit arrow: \r\n{(int)DimensionStyle.ArrowFit.Auto:D}) Auto - Display when space permits\r\n{(int)DimensionStyle.ArrowFit.ArrowsInside:D}) Force arrows inside extensions\r\n{(int)DimensionStyle.ArrowFit.ArrowsOutside:D}) Force arrows outside extensions", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Boolean() { Name = "Dimension Inline", NickName = "I", Description = "Draw dimension line between extension lines if arrows are outside", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Leader Arrow", NickName = "La", Description = "Leader Arrow", Optional = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number() { Name = "Leader Arrow Size", NickName = "Ls", Description = "Leader Arrow Size", Optional = true }, ZuiComponent.ParamRelevance.Primary),
        };
        /// <summary>
        /// Mirrors the inputs one for one, so the merged value of every field is readable
        /// downstream even when it came from the incoming settings.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings" }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Arrow 1", NickName = "A1", Description = "Arrow 1" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Arrow 2", NickName = "A2", Description = "Arrow 2" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number() { Name = "Arrow Size", NickName = "S", Description = "Arrow Size" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Integer() { Name = "Fit Arrow", NickName = "Fa", Description = $"Fit arrow: \r\n{(int)DimensionStyle.ArrowFit.Auto:D}) Auto - Display when space permits\r\n{(int)DimensionStyle.ArrowFit.ArrowsInside:D}) Force arrows inside extensions\r\n{(int)DimensionStyle.ArrowFit.ArrowsOutside:D}) Force arrows outside extensions" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Boolean() { Name = "Dimension Inline", NickName = "I", Description = "Draw dimension line between extension lines if arrows are outside" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrow() { Name = "Leader Arrow", NickName = "La", Description = "Leader Arrow" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number() { Name = "Leader Arrow Size", NickName = "Ls", Description = "Leader Arrow Size" }, ZuiComponent.ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        /// <summary>
        /// Grasshopper stores this id in saved definitions to find the component again, so changing
        /// it would orphan existing instances.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{169fee80-074f-4b6a-9e60-cde26129d10b}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("ArrowAttribute");

        public Component_AnnotationStyleArrows() : base("Annotation Arrow Settings", "AS-Arrows", "Annotation Style Arrow Settings", ModuleOptions.ComponentsCategory, "Annotations") { }

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The index advances through the input definitions in step with each read, so each
            // call fetches the parameter declared at that position.
            int index = 0;
            // Only the first read's result is checked. If it reports failure, the solve stops
            // before any output is set. The other inputs may stay empty and are handled as nulls
            // below.
            if (!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Annotations.GH_AnnotationArrowSettings.Attributes attributes))
                return;
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrow arrow1);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrow arrow2);
            TryGetData(DA, inputs[index++].Param.Name, out double? arrowSize);
            TryGetData(DA, inputs[index++].Param.Name, out DimensionStyle.ArrowFit? fitArrow);
            TryGetData(DA, inputs[index++].Param.Name, out bool? dimensionInline);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrow leaderArrow);
            TryGetData(DA, inputs[index++].Param.Name, out double? leaderArrowSize);

            // With no incoming settings, a fresh attributes object is used, so the individual
            // inputs alone build the result.
            attributes = attributes ?? new GH_AnnotationArrowSettings.Attributes();
            // Each `??` keeps the incoming value when its input is empty. For example, incoming
            // ArrowSize 2 with S empty gives 2, and S = 5 gives 5.
            attributes.Arrow1 = arrow1 ?? attributes.Arrow1;
            attributes.Arrow2 = arrow2 ?? attributes.Arrow2;
            attributes.ArrowSize = arrowSize ?? attributes.ArrowSize;
            attributes.FitArrow = fitArrow ?? attributes.FitArrow;
            attributes.DimensionInline = dimensionInline ?? attributes.DimensionInline;
            attributes.LeaderArrow = leaderArrow ?? attributes.LeaderArrow;
            attributes.LeaderArrowSize = leaderArrowSize ?? attributes.LeaderArrowSize;

            // An integer outside the defined enum members, for example one not shown in the Fit
            // Arrow description, raises a warning and ends the solve with no outputs. This runs
            // after the merge, so it also catches a bad value carried in the incoming settings.
            if (attributes.FitArrow.HasValue && !Enum.IsDefined(typeof(DimensionStyle.ArrowFit), attributes.FitArrow)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, string.Format("'{0}' is not a valid fit arrow value", (int)attributes.FitArrow.Value)); return; }
            // Reset so the output definitions are walked from the start, in the same order as the
            // reads above.
            index = 0;
            // Values are passed as delegates, so each one is computed inside TrySetData rather
            // than here.
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ToGoo());
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Arrow1);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.Arrow2);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.ArrowSize);
            // Converted back to a nullable int to suit the integer output, which matches the Fit
            // Arrow input's numbering.
            TrySetData(DA, outputs[index++].Param.Name, () => (int?)attributes.FitArrow);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.DimensionInline);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.LeaderArrow);
            TrySetData(DA, outputs[index++].Param.Name, () => attributes.LeaderArrowSize);
        }
    }
}
