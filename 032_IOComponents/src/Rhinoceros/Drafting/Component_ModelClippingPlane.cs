/*
 * Builds a new clipping plane or edits a copy of an incoming one, then reports the resulting
 * plane's properties as outputs. Inputs are read one by one in the order of the input definitions.
 * If any input other than the clipping plane itself has a value, the incoming plane (or a default
 * 10 by 10 plane on world XY) is duplicated and each supplied value is applied. Otherwise the
 * incoming plane passes through unchanged. The outputs are then derived from the final plane's
 * surface, annotation settings and viewport IDs.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using IOComponents.Properties;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Drafting
{
    /// <summary>
    /// One component serves both to construct and to deconstruct a clipping plane, because every
    /// input is optional and every output mirrors an input.
    /// </summary>
    public class Component_ModelClippingPlane : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.quinary;

        /// <summary>
        /// Grasshopper uses this GUID to identify the component in saved definitions, so changing
        /// it breaks existing files that contain the component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{7C488669-B4F8-4647-8448-4713E0D94287}");
        protected override Bitmap Icon => Resources.ClipPlane_24x24;


        public Component_ModelClippingPlane() : base("Model Clipping Plane", "Clipping Plane", "A planar object used to visibly clip away geometry in a specific viewport.", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// The order of these entries matters: SolveInstance reads them through an incrementing
        /// index, so reordering entries would route values into the wrong local variables.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[8]
        {
            new ParamDefinition(new Param_ClippingPlane{Name = "Clipping Plane", NickName = "Cp", Description = "The Rhino clipping plane", Optional = true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Plane{Name = "Plane", NickName = "P", Description = "The plane that defines the clipping surface.", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number{Name = "Size", NickName = "S", Description = "Dimension of the clipping plane in the plane's U & V direction", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number{Name = "Depth", NickName = "D", Description = "The distance that the clipping has an effect", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean{Name = "Depth Enabled", NickName = "De", Description = "Determines if the clipping plane depth should be used", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer{Name = "Label", NickName = "Ls", Description = "Label Style: \r\n" + string.Format("{0:D}) None\r\n", SectionLabelStyle.None) + string.Format("{0:D}) Dot\r\n", SectionLabelStyle.Dot) + string.Format("{0:D}) Text", SectionLabelStyle.Text), Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelAnnotationStyle{Name = "Style", NickName = "As", Description = "The annotation style used to determine how the clipping plane is drawn with respect to arrows and fonts", Optional = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelSpaceViewport{Name = "Viewports", NickName = "V", Description = "Viewport where the clipping plane will be active", Optional = true, Access = GH_ParamAccess.list}, ParamRelevance.Primary)
        };

        /// <summary>
        /// These outputs mirror the inputs entry for entry and are written in this same order by
        /// the output section of SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[8]
        {
            new ParamDefinition(new Param_ClippingPlane{Name = "Clipping Plane", NickName = "Cp", Description = "The Rhino clipping plane"}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Plane{Name = "Plane", NickName = "P", Description = "The plane that defines the clipping surface", Hidden = true}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number{Name = "Size", NickName = "S", Description = "Dimension of the clipping plane in the plane's U & V direction"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number{Name = "Depth", NickName = "D", Description = "The distance that the clipping has an effect"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean{Name = "Depth Enabled", NickName = "De", Description = "Determines if the clipping plane depth should be used"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer{Name = "Label", NickName = "Ls", Description = "Label Style: \r\n" + string.Format("{0:D}) None\r\n", SectionLabelStyle.None) + string.Format("{0:D}) Dot\r\n", SectionLabelStyle.Dot) + string.Format("{0:D}) Text", SectionLabelStyle.Text)}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelAnnotationStyle{Name = "Style", NickName = "As", Description = "The annotation style used to determine how the clipping plane is drawn with respect to arrows and fonts"}, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelSpaceViewport{Name = "Viewports", NickName = "V", Description = "Viewports where the clipping plane will be active", Access = GH_ParamAccess.list}, ParamRelevance.Primary)
        };

        /// <summary>
        /// Gives the Label input named choices so users can pick a style by name instead of typing
        /// its integer.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // The lookup is by name, so if no input is called "Label", or it is not an integer
            // parameter, no named values are added and no error is raised.
            int index = Params.IndexOfInputParam("Label");
            if (index >= 0)
            {
                if (Params.Input[index] is Param_Integer parameter)
                {
                    // Clearing first keeps repeated maintenance calls from adding the same named
                    // values again.
                    parameter.ClearNamedValues();
                    parameter.AddNamedValue(Enum.GetName(typeof(SectionLabelStyle), SectionLabelStyle.None), (int)SectionLabelStyle.None);
                    parameter.AddNamedValue(Enum.GetName(typeof(SectionLabelStyle), SectionLabelStyle.Dot), (int)SectionLabelStyle.Dot);
                    parameter.AddNamedValue(Enum.GetName(typeof(SectionLabelStyle), SectionLabelStyle.Text), (int)SectionLabelStyle.Text);
                }
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var clippingPlane = default(GH_ClippingPlane);
            int inputIndex = 0;
            #region Read inputs
            // Each read stops the solve when it fails, so no output is set for that iteration.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out clippingPlane)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Plane? plane)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out double? planeSize)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out double? planeDepth)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? enabled)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out SectionLabelStyle? labelStyle)) { return; }

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelAnnotationStyle annotationStyle)) { return; }

            if (!TryGetDataList(DA, inputs[inputIndex++].Param.Name, out ModelSpaceViewport[] viewports)) { return; }
            #endregion

            // The incoming clipping plane is deliberately left out of this check, so a lone plane
            // input is passed straight through without being copied.
            if (AnyHasValue(labelStyle, annotationStyle, plane, planeSize, planeDepth, enabled, viewports))
            {
                // Integers that map to no SectionLabelStyle member are rejected before any plane
                // is built, for example a value of 7 when only None, Dot and Text exist.
                if (labelStyle.HasValue && !Enum.IsDefined(typeof(SectionLabelStyle), labelStyle))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, string.Format("'{0}' is not a valid label style value", labelStyle));
                    return;
                }

                // Modifications go to a duplicate so the upstream object is not changed; with no
                // input, the default surface spans -5 to 5 in both directions around the world
                // origin.
                var newClippingPlane = clippingPlane?.DuplicateClippingPlane() ?? new GH_ClippingPlane(new ClippingPlaneSurface(new PlaneSurface(Plane.WorldXY, new Interval(-5, 5), new Interval(-5, 5))));
                // The result is new geometry, so it does not carry over the reference ID of the
                // source object.
                newClippingPlane.ReferenceID = Guid.Empty;

                if (AnyHasValue(plane, planeSize))
                {
                    // When only a size is given, the current plane is rebuilt from the surface's
                    // center point (the midpoint of both domains), keeping its X axis and negating
                    // its Y axis, to match the reversal applied below.
                    var newPlane = plane ?? (clippingPlane is null ? Plane.WorldXY : new Plane(clippingPlane.Value.PointAt(clippingPlane.Value.Domain(0).Mid, clippingPlane.Value.Domain(1).Mid), clippingPlane.Value.Plane.XAxis, -clippingPlane.Value.Plane.YAxis));
                    // A given size becomes a centered interval of that total length, so a size of
                    // 8 gives -4 to 4 in both directions; without a size, each direction keeps its
                    // current extents, or -5 to 5 when there is no input plane.
                    var newSize1 = planeSize is null ? clippingPlane?.Value.GetExtents(0) ?? new Interval(-5, 5) : new Interval(-0.5 * planeSize.Value, 0.5 * planeSize.Value);
                    var newSize2 = planeSize is null ? clippingPlane?.Value.GetExtents(1) ?? new Interval(-5, 5) : new Interval(-0.5 * planeSize.Value, 0.5 * planeSize.Value);
                    var newPlaneSurface = new PlaneSurface(newPlane, newSize1, newSize2);
                    newClippingPlane.Value = new ClippingPlaneSurface(newPlaneSurface);
                    // Reverses the second surface direction; the plane derivations here and in the
                    // Plane output negate the Y axis to match this.
                    newClippingPlane.Value.Reverse(1, true);
                }

                if (labelStyle.HasValue) { newClippingPlane.LabelStyle = labelStyle.Value; }
                if (annotationStyle != null) { newClippingPlane.AnnotationStyle = annotationStyle; }
                if (planeDepth != null) { newClippingPlane.Value.PlaneDepth = planeDepth.Value; }
                if (enabled != null) { newClippingPlane.Value.PlaneDepthEnabled = enabled.Value; }

                // Participation lists are turned off on every plane this component modifies,
                // whatever the input plane had.
                newClippingPlane.Value.ParticipationListsEnabled = false;

                if (viewports != null)
                {
                    // Null viewports are skipped. Viewports without an ID only raise a warning.
                    // The rest have their IDs added to the plane's existing list, and nothing here
                    // removes IDs the duplicated plane already had.
                    foreach (var viewport in viewports.Where(x => !(x is null)))
                    {
                        if (viewport.Id is null || viewport.Id == Guid.Empty)
                        {
                            // The name is wrapped in parentheses only when present, so an unnamed
                            // viewport yields the text "Viewport  does not...".
                            var viewportName = string.IsNullOrEmpty(viewport.Name) ? string.Empty : $"({viewport.Name})";
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Viewport {viewportName} does not contain an ID and must be added to the document before it can be assigned to this clipping plane.");
                        }
                        else
                        {
                            newClippingPlane.Value.AddClipViewportId(viewport.Id.Value);
                        }
                    }
                }

                // Replacing the local variable makes the output section report the modified plane
                // rather than the input.
                clippingPlane = newClippingPlane;
            }

            #region Set outputs
            // With no input plane and no override values, nothing is output.
            if (!(clippingPlane is null))
            {
                int outputIndex = 0;
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane);

                // Uses the same center-point and negated-Y construction as the input handling, so
                // feeding this Plane output back into the input recreates the same orientation.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () =>
                    clippingPlane.Value is null ? default(Plane?) :
                        new Plane(clippingPlane.Value.PointAt(clippingPlane.Value.Domain(0).Mid, clippingPlane.Value.Domain(1).Mid),
                        clippingPlane.Value.Plane.XAxis, -clippingPlane.Value.Plane.YAxis));

                // Only the first direction's extent length is reported: extents of -4 to 4 give 8,
                // and a different length in the second direction is not shown.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.Value?.GetExtents(0).Length);

                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.Value?.PlaneDepth);

                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.Value?.PlaneDepthEnabled);

                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.LabelStyle);

                TrySetData(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.AnnotationStyle);

                // Stored IDs are resolved against the active Rhino document; an ID that does not
                // resolve to a ModelSpaceViewport becomes a null entry because of the "as" cast.
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => clippingPlane.Value?.ViewportIds()?.Select(id => ModelContent.FromId(Instances.ActiveRhinoDoc, id) as ModelSpaceViewport).ToList());
            }
            #endregion
        }
    }
}
