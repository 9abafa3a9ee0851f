/*
 * Grasshopper component that builds, edits or splits a Rhino model construction plane. The static
 * constructor defines seven inputs and seven outputs, and SolveInstance walks those arrays with a
 * running index, so the order of its reads and writes must match the definition order. A given
 * CPlane serves as the base and each supplied field input overrides it; without a base, a default
 * plane is built and missing fields are filled from each other or from fixed values.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Kernel.Parameters;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Viewports
{
    /// <summary>
    /// Represents a model construction plane component.
    /// </summary>
    public class Component_ModelConstructionPlane : ZuiComponent
    {
        /// <summary>
        /// Runs once before the class is first used, so all instances share these definitions.
        /// Every input is optional, which lets the component start from the field inputs alone.
        /// </summary>
        static Component_ModelConstructionPlane()
        {
            inputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_ModelConstructionPlane { Name = "CPlane", NickName = "Cp", Description = "The model construction plane", Optional = true }),
                new ParamDefinition(new Param_String { Name = "Title", NickName = "T", Description = "The title of the construction plane", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Plane { Name = "Plane", NickName = "P", Description = "The construction plane coordinate system.", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Number { Name = "Spacing", NickName = "S", Description = "Grid line spacing.", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Number { Name = "Snap", NickName = "Ss", Description = "Grid line snap spacing.", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Integer { Name = "Count", NickName = "C", Description = "Grid line count.", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Integer { Name = "Frequency", NickName = "F", Description = "Grid thick line frequency.", Optional = true }, ParamRelevance.Primary)
            };

            outputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_ModelConstructionPlane { Name = "CPlane", NickName = "Cp", Description = "The model construction plane" }),
                new ParamDefinition(new Param_String { Name = "Title", NickName = "T", Description = "The title of the construction plane" }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Plane { Name = "Plane", NickName = "P", Description = "The construction plane coordinate system.", Hidden = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Number { Name = "Spacing", NickName = "S", Description = "Grid line spacing." }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Number { Name = "Snap", NickName = "Ss", Description = "Grid line snap spacing." }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Integer { Name = "Count", NickName = "C", Description = "Grid line count." }, ParamRelevance.Primary),
                new ParamDefinition(new Param_Integer { Name = "Frequency", NickName = "F", Description = "Grid thick line frequency." }, ParamRelevance.Primary)
            };
        }

        public Component_ModelConstructionPlane() : base("Model CPlane", "CPlane", "Model CPlane", ModuleOptions.ComponentsCategory, ModuleOptions.ViewportsSubcategory) { }
        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper uses this value to identify the component type, so it must stay the same.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{4B4831CB-8E9C-46B5-AE41-DBFC0F98C99E}");
        protected override Bitmap Icon => Properties.Resources.ConstructionPlanes_24x24;
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        private static ConstructionPlane DefaultConstructionPlane()
        {
            // Base used when no CPlane arrives: five grid lines and no thick lines.
            return new ConstructionPlane { GridLineCount = 5, ThickLineFrequency = 0 };
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ModelConstructionPlane cplane;

            int inputIndex = 0;
            // When TryGetData returns false for the CPlane input, solving stops with no outputs
            // set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out cplane))
                return;

            string title;                   TryGetData(DA, inputs[inputIndex++].Param.Name, out title);
            Plane? plane;                   TryGetData(DA, inputs[inputIndex++].Param.Name, out plane);
            double? spacing;                TryGetData(DA, inputs[inputIndex++].Param.Name, out spacing);
            double? snap;                   TryGetData(DA, inputs[inputIndex++].Param.Name, out snap);
            int? count;                     TryGetData(DA, inputs[inputIndex++].Param.Name, out count);
            int? frequency;                 TryGetData(DA, inputs[inputIndex++].Param.Name, out frequency);

            // When AnyHasValue returns false, a given CPlane passes through unchanged, and without
            // one no outputs are set.
            var any = AnyHasValue(title, plane, spacing, snap, count, frequency);

            if (any)
            {
                // When a CPlane was given, fields with no input keep its values, because the else
                // branches below only run without one.
                var modified = cplane?.ToConstructionPlane(null) ?? DefaultConstructionPlane();

                if (title        != null) modified.Name          = title;
                if (plane        != null) modified.Plane         = plane.Value;
                // Without a base, spacing and snap fall back to each other's raw input and then to
                // 1, so the order of these two lines does not matter. Example: only Snap = 0.5
                // gives GridSpacing 0.5 and SnapSpacing 0.5.
                if (spacing      != null) modified.GridSpacing   = spacing.Value;      else if (cplane == null) modified.GridSpacing       = snap      ?? 1;
                if (snap         != null) modified.SnapSpacing   = snap.Value;         else if (cplane == null) modified.SnapSpacing       = spacing   ?? 1;
                // Without a base or a count, the line count is twice the frequency, else 5.
                // Example: Frequency = 4 alone gives GridLineCount 8 and ThickLineFrequency 4.
                if (count        != null) modified.GridLineCount = count.Value;        else if (cplane == null) modified.GridLineCount     = frequency != null ? frequency.Value * 2 : 5;
                if (frequency    != null) modified.ThickLineFrequency = frequency.Value; else if (cplane == null) modified.ThickLineFrequency = 0;

                // The edited plane replaces any incoming one for every output below.
                cplane = new ModelConstructionPlane(modified);
            }

            if (cplane != null)
            {
                // Output
                int outputIndex = 0;
                // Outputs are written in the order of the output definitions, each value passed to
                // TrySetData as a lambda.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.Title);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.Plane);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.GridSpacing);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.SnapSpacing);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.LineCount);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cplane.ThickLineFrequency);
            }
        }

        //Static
        private static readonly ParamDefinition[] inputs;
        private static readonly ParamDefinition[] outputs;
    }
}
