/*
 * Builds a Rhino hatch from a planar boundary surface, or copies an incoming hatch, and then
 * applies any pattern, placement and display settings that were supplied. The input and output
 * tables list their parameters in a fixed order. SolveInstance reads and writes them by walking
 * each table with a running index, so the sequence of calls must match the order of the table
 * entries. Each property takes the supplied input first, then the value from the incoming hatch,
 * then a default. The finished hatch and each of its properties are sent to the outputs.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Rhino.Display;
using Rhino.Geometry;
using System;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Represents a hatch object that does work similar to the hatch command in rhino 6 or 7
    /// </summary>
    public class Component_Hatch : ZuiComponent
    {
        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <inheritdoc/>
        public override Guid ComponentGuid => new Guid("{3BBD57F0-D6D7-4863-AB2B-D094015B286C}");

        /// <inheritdoc/>
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("Hatch");

        /// <inheritdoc/>
        public Component_Hatch() : base("Model Hatch", "Hatch", "Model Hatch", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {
        }

        /// <summary>
        /// Order is significant: SolveInstance reads these by position, so reordering entries would
        /// hand each TryGetData call a parameter of a different type than its out variable expects.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[9]
        { new ParamDefinition(new Param_Hatch { Name = "Hatch", NickName = "H", Description = "The Rhino hatch", Optional = true }, ParamRelevance.Binding),
          new ParamDefinition(new Param_Surface { Name = "Boundary", NickName = "B", Description = "The planar surface which defines the boundaries of the hatch", Optional = true, Hidden=true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelHatchPattern { Name = "Hatch Pattern", NickName = "P", Description= "Hatch pattern style", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Point { Name = "Base Point", NickName = "Bp", Description = "The hatch pattern base point", Optional = true, Hidden = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Rotation", NickName = "R", Description = "Pattern rotation", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Scale", NickName = "S", Description = "Pattern scale", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Show Boundary", NickName = "Sb", Description= "Show Boundary", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Colour { Name = "Background", NickName = "Bc", Description = "Background colour", Optional = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_DisplayColorGradient { Name = "Fill Style", NickName = "Fs", Description = "Fill style", Optional = true }, ParamRelevance.Primary)
        };
        /// <summary>
        /// Mirrors the input order so each setting can be passed through to the output at the same
        /// position; the fill output is hidden, unlike its input.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[9]
        {
          new ParamDefinition(new Param_Hatch { Name = "Hatch", NickName = "H", Description = "The Rhino hatch" }, ParamRelevance.Binding),
          new ParamDefinition(new Param_Surface { Name = "Boundary", NickName = "B", Description = "The planar surface which defines the boundaries of the hatch", Hidden=true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_ModelHatchPattern { Name = "Hatch Pattern", NickName = "P", Description = "Hatch pattern style" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Point { Name = "Base Point", NickName = "Bp", Description = "The hatch pattern base point", Hidden = true }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Rotation", NickName = "R", Description = "Pattern rotation" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Number { Name = "Scale", NickName = "S", Description = "Pattern scale" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Boolean { Name = "Show Boundary", NickName = "Sb", Description = "Show Boundary" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_Colour { Name = "Background", NickName = "Bc", Description = "Background colour" }, ParamRelevance.Primary),
          new ParamDefinition(new Param_DisplayColorGradient { Name = "Fill Style", NickName = "Fs", Description = "Fill style", Hidden = true }, ParamRelevance.Primary)
        };

        /// <inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Each read below increments this index, so the reads must stay in the same order as
            // the inputs table.
            int inputIndex = 0;

            // Only the hatch and boundary reads stop the solve when TryGetData returns false; the
            // other reads are unchecked, and their nullable results mean "not supplied" later on.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_Hatch inHatch)) { return; }
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Brep inBoundary)) { return; }
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_ModelHatchPattern inPattern);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Point3d? inBasePoint);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? inRotation);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? inScale);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? showBoundaryFlag);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out System.Drawing.Color? inBgcolor);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ColorGradient inFill);

            // Without an active Rhino document the component ends here and sets no outputs.
            if (Grasshopper.Instances.ActiveRhinoDoc is null) { return; }

            // A missing scale is allowed and means "keep the existing value"; 0 or a negative
            // value is rejected, while exactly 1e-6 passes.
            if (inScale is not null && inScale.Value < 1e-6)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Scale value may not be less than 1e-6");
                return;
            }

            int outputIndex = 0;
            GH_Hatch outHatch = null;

            // When a boundary is supplied, it replaces the geometry of any incoming hatch, but the
            // incoming hatch still provides fallback values for the properties below.
            if (inBoundary is not null)
            {
                // Builds the hatch from face 0 with rotation 0, scale 1 and the world origin as
                // base point; rotation, scale and base point are overwritten further down.
                var hatch = Hatch.CreateFromBrep(inBoundary, 0, -1, 0, 1, Point3d.Origin);
                if (hatch is null)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input Boundary is not valid for Hatch creation.");
                    return;
                }
                hatch.PatternIndex = -1; // hatch is user defined.
                outHatch = new GH_Hatch(hatch);
            }
            else
            {
                // Duplicating keeps later edits off the incoming hatch; if there is neither a
                // boundary nor a hatch, an empty wrapper is used, and its Value is checked before
                // any use.
                outHatch = inHatch?.DuplicateHatch() ?? new GH_Hatch();
            }

            // Each property resolves as input, then incoming hatch, then default; for example,
            // with no Show Boundary input and no incoming hatch, BoundaryVisible becomes false.
            outHatch.Pattern = inPattern ?? inHatch?.Pattern;
            outHatch.BoundaryVisible = showBoundaryFlag ?? (inHatch?.BoundaryVisible ?? false);
            outHatch.BackgroundColor = inBgcolor ?? (inHatch?.BackgroundColor ?? System.Drawing.Color.Empty);

            // These properties live on the underlying Rhino hatch, so they are set only when one
            // exists; for an empty wrapper the outputs below receive null through the ?. accesses.
            if(outHatch.Value is not null)
            {
                // Without a scale input and without an incoming hatch, the scale becomes 1.0; an
                // input of 2 gives 2 no matter what the incoming hatch holds.
                outHatch.Value.PatternScale = inScale ?? (inHatch is null? 1.0: inHatch.Value.PatternScale);
                outHatch.Value.PatternRotation = inRotation ?? (inHatch is null ? 0.0 : inHatch.Value.PatternRotation);
                outHatch.Value.BasePoint = inBasePoint ?? (inHatch is null ? Point3d.Origin : inHatch.Value.BasePoint);

                // If neither a fill input nor an incoming hatch is present, null is passed to
                // SetGradientFill.
                outHatch.Value.SetGradientFill(inFill ?? (inHatch?.Value.GetGradientFill()));
            }


            // Writes follow the outputs table order with a running index, in the same way the
            // reads did.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Brep);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Pattern);
            // Gives null instead of throwing when the wrapper holds no Rhino hatch.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Value?.BasePoint);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Value?.PatternRotation);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Value?.PatternScale);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.BoundaryVisible);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.BackgroundColor);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => outHatch.Value?.GetGradientFill());
        }
    }
}
