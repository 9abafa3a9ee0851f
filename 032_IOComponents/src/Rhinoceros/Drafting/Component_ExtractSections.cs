/*
 * Cuts model objects with a clipping plane and returns the section boundary curves and filled
 * hatches as model objects. SolveInstance reads the plane and one object, makes an output list
 * only for each output parameter that exists, and calls ComputeSections with the identity
 * transform. ComputeSections moves the plane into the object's local space, intersects it
 * according to the geometry type, joins the pieces, applies any section style overrides and
 * appends curve and hatch objects to the lists. Block instances recurse into their definition
 * objects with a composed transform, and the results are moved back by the instance transform.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace IOComponents.Rhinoceros.Drafting
{
    public class Component_ExtractSections : ZuiComponent
    {
        /// <summary>
        /// Order matters: SolveInstance reads these by position, with the clipping plane first and
        /// the objects second.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        [
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Clipping Plane",
                NickName = "Cp",
                Description = "The clipping plane used to extract the sections",
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Objects",
                NickName = "O",
                Description = "The model objects to be clipped",
            }, ParamRelevance.Binding),
        ];
        /// <summary>
        /// Index 0 is the curves output and index 1 the hatches output, and SolveInstance relies on
        /// that order.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        [
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Curves",
                NickName = "C",
                Description = "The planar boundary curves of each object in the clipped section",
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject()
            {
                Name = "Hatches",
                NickName = "H",
                Description = "The filled regions (i.e. hatches) of each clipped section",
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Primary),
        ];

        public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{c7126fa6-0285-4258-b61d-b0c0174cfeaf}");

        protected override Bitmap Icon => Properties.Resources.ExtractClippingSections_24x24;

        public Component_ExtractSections()
          : base("Extract Sections", "Extract Sections",
              "Extracts the section boundary and fills (i.e. hatches) from the objects clipped by a clipping plane.",
              ModuleOptions.ComponentsCategory,
              ModuleOptions.DraftingSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Pads the thin axes of a box that is flat in some direction, so the plane surface built
        /// through it has some room. For example, with diagonal (10, 4, 0) the smallest extent is
        /// 0, so scaling becomes 0.1 × 10 = 1; only Z is at most 1, so the box grows by 1 on each
        /// side in Z. A box with all extents zero pads every axis by 0.1.
        /// </summary>
        private void InflateFlatBox(ref BoundingBox box)
        {
            if (!box.IsValid) return;

            var diagonal = box.Diagonal;
            var scaling = diagonal.MinimumCoordinate;
            // Boxes whose smallest extent is above SqrtEpsilon are left exactly as they were.
            if (scaling <= RhinoMath.SqrtEpsilon)
            {
                scaling = 0.1 * diagonal.MaximumCoordinate;
                if (scaling <= RhinoMath.SqrtEpsilon)
                    scaling = 0.1;

                if (diagonal.X <= scaling)
                {
                    var min = box.Min;
                    min.X -= scaling;
                    box.Min = min;
                    var max = box.Max;
                    max.X += scaling;
                    box.Max = max;
                }
                if (diagonal.Y <= scaling)
                {
                    var min = box.Min;
                    min.Y -= scaling;
                    box.Min = min;
                    var max = box.Max;
                    max.Y += scaling;
                    box.Max = max;
                }
                if (diagonal.Z <= scaling)
                {
                    var min = box.Min;
                    min.Z -= scaling;
                    box.Min = min;
                    var max = box.Max;
                    max.Z += scaling;
                    box.Max = max;
                }
            }
        }

        /// <summary>
        /// Appends results to curves and hatches, and a null list means that output is not wanted.
        /// xform is the transform that has built up from the top-level object down to obj, and it
        /// is the identity for top-level calls.
        /// </summary>
        private void ComputeSections(
          ModelObject obj,
          ModelObject sectioner,
          Transform xform,
          List<ModelObject> curves,
          List<ModelObject> hatches)
        {
            if (obj is null || sectioner is null) return;
            if (hatches is null && curves is null) return;

            if (!(sectioner.Geometry is Grasshopper.Kernel.Types.GH_ClippingPlane clipper)
              || !clipper.IsValid)
            {
                AddRuntimeMessage(
                  GH_RuntimeMessageLevel.Error,
                  "Invalid clipping plane.");
                return;
            }

            var tol = DocumentTolerance();
            Curve[] xsectCurves = null;
            Point3d[] xsectPoints = null;
            var plane = clipper.Value.Plane;
            // The plane is brought into obj's own coordinate system by the inverse of the built-up
            // transform, so the intersection happens in local space.
            xform.TryGetInverse(out var inv);
            plane.Transform(inv);

            // Objects without geometry or a bounding box give no output.
            if (!(obj.Geometry?.Boundingbox is BoundingBox box)) return;

            // Values 1 to 3 mean the box is flat in one, two or three directions, and only those
            // boxes get padded.
            var degenerateCase = box.IsDegenerate(tol);
            if (degenerateCase > 0 && degenerateCase < 4) InflateFlatBox(ref box);
            // Grows the box by 5 units in every direction, so the plane surface reaches past the
            // object.
            box.Inflate(5);
            var surface = PlaneSurface.CreateThroughBox(plane, box);
            if (surface is null || !surface.IsValid)
            {
                AddRuntimeMessage(
                  GH_RuntimeMessageLevel.Error,
                  "Failed to create section plane surface.");
                return;
            }

            // Breps and surfaces are intersected directly. Boxes, extrusions and SubDs are turned
            // into Breps first. Meshes use MeshPlane with a scaled tolerance, and each polyline is
            // wrapped as a curve. Any other geometry type gives nothing.
            switch (obj?.Geometry)
            {
                case Grasshopper.Kernel.Types.GH_Brep goo:
                    Intersection.BrepPlane(goo.Value, plane, tol, true, out xsectCurves, out xsectPoints);
                    break;
                case Grasshopper.Kernel.Types.GH_Box goo:
                    var brep = goo.Value.ToBrep();
                    Intersection.BrepPlane(brep, plane, tol, true, out xsectCurves, out xsectPoints);
                    break;
                case Grasshopper.Kernel.Types.GH_Surface goo:
                    Intersection.BrepPlane(goo.Value, plane, tol, true, out xsectCurves, out xsectPoints);
                    break;
                case Grasshopper.Kernel.Types.GH_Extrusion goo:
                    Intersection.BrepPlane(goo.Value.ToBrep(), plane, tol, true, out xsectCurves, out xsectPoints);
                    break;
                case Grasshopper.Kernel.Types.GH_SubD goo:
                    Intersection.BrepPlane(goo.Value.ToBrep(), plane, tol, true, out xsectCurves, out xsectPoints);
                    break;
                case Grasshopper.Kernel.Types.GH_Mesh goo:
                    var ngon = Intersection.MeshPlane(
                      goo.Value, null, plane,
                      tol * Intersection.MeshIntersectionsTolerancesCoefficient);
                    // If MeshPlane returns null, xsectCurves stays null and the empty check below
                    // ends the call.
                    xsectCurves = ngon?.Select(x => new PolylineCurve(x)).ToArray();
                    break;
                case Grasshopper.Kernel.Types.GH_InstanceReference ircoo:
                    var idef = ircoo.InstanceDefinition;
                    if (idef?.Objects is object)
                    {
                        // Composes the transforms so that nested instances pass the full transform
                        // down, and the plane then ends up in the deepest local space.
                        var childXform = xform * ircoo.ModelTransform;
                        foreach (var child in idef.Objects)
                        {
                            if (child is null) continue;
                            // Each child list is null exactly when the matching parent list is
                            // null, so the recursion skips the same outputs.
                            var childHatches = hatches is null ? null : new List<ModelObject>();
                            var childCurves = curves is null ? null : new List<ModelObject>();
                            ComputeSections(child, sectioner, childXform, childCurves, childHatches);

                            hatches?.AddRange(childHatches.Select(hatch =>
                            {
                                // Child results come back in the child's local space, so each one
                                // is moved by this instance's own model transform before it joins
                                // the parent lists.
                                hatch.Attribs.Geometry = hatch.Geometry.Transform(ircoo.ModelTransform);
                                return hatch;
                            }));
                            curves?.AddRange(childCurves.Select(curve =>
                            {
                                curve.Attribs.Geometry = curve.Geometry.Transform(ircoo.ModelTransform);
                                return curve;
                            }));
                        }
                    }
                    // Returns here because the child results are already added, so the joining,
                    // styling and hatch steps below are not run for the instance itself.
                    return;
                default:
                    return;
            }

            // No intersection means nothing is added for this object.
            if (xsectCurves is null || xsectCurves.Length == 0) return;

            // Joins the touching pieces into longer curves so closed loops can form, which the
            // hatch step needs.
            xsectCurves = Curve.JoinCurves(xsectCurves, tol);

            // Starts from the object's own drafting and display, and the section style below may
            // replace parts of them.
            var curveDrafting = obj.Drafting;
            var curveDisplay = obj.Display;
            var hatchDrafting = obj.Drafting;
            var hatchDisplay = obj.Display;
            // The effective section style is resolved only when the object has a section style
            // set.
            ModelSectionStyle sectionStyle = obj.SectionStyle is object ? obj.EffectiveSectionStyle(null, sectioner) : null;
            if (sectionStyle is object)
            {
                // Copies the current drafting attributes, or uses defaults when there are none,
                // and then replaces only the linetype or line weight that the style sets.
                if (AnyHasValue(sectionStyle.BoundaryLinetype, sectionStyle.BoundaryLineWeight))
                {
                    var newState = curveDrafting?.ToAttributes() ?? default;
                    if (sectionStyle.BoundaryLinetype is not null)
                        newState.Linetype = (ObjectDraftingLinetype.Value)sectionStyle.BoundaryLinetype;
                    if (sectionStyle.BoundaryLineWeight is double lw)
                        newState.LineWidth = (ObjectDraftingLineWidth.Value)lw;
                    curveDrafting = (ObjectDrafting)newState;
                }

                // A boundary color equal to ColorNone becomes ByLayer, and any other color is used
                // as given.
                if (AnyHasValue(sectionStyle.BoundaryColor))
                {
                    var newState = curveDisplay?.ToAttributes() ?? default;
                    if (sectionStyle.BoundaryColor.HasValue)
                        newState.Color = sectionStyle.BoundaryColor.Value == ModelColors.ColorNone ? ObjectDisplayColor.Value.ByLayer : (ObjectDisplayColor.Value)(ModelColor)sectionStyle.BoundaryColor.Value;
                    curveDisplay = (ObjectDisplay)newState;
                }

                // The hatch color follows the same ColorNone-to-ByLayer rule, while hatch drafting
                // stays the object's own.
                if (AnyHasValue(sectionStyle.HatchPatternColor))
                {
                    var newState = hatchDisplay?.ToAttributes() ?? default;
                    if (sectionStyle.HatchPatternColor.HasValue)
                        newState.Color = sectionStyle.HatchPatternColor.Value == ModelColors.ColorNone ? ObjectDisplayColor.Value.ByLayer : (ObjectDisplayColor.Value)(ModelColor)sectionStyle.HatchPatternColor.Value;
                    hatchDisplay = (ObjectDisplay)newState;
                }
            }

            if (curves is object)
            {
                foreach (var xsect in xsectCurves)
                {
                    // Each curve copies the source object's attributes, then takes the joined
                    // curve as its geometry along with the section drafting and display.
                    var state = ((ModelContent)obj).ToAttributes(false, false) as ModelObject.Attributes;
                    state.Geometry = GH_Convert.ToGeometricGoo(xsect);
                    state.Drafting = curveDrafting;
                    state.Display = curveDisplay;
                    curves.Add((ModelObject)state);
                }
            }

            if (hatches is object)
            {
                // Only the valid closed curves are collected; open or invalid ones are skipped.
                var onlyClosed = new List<Curve>();
                for (int i = 0; i < xsectCurves.Length; i++)
                {
                    var curve = xsectCurves[i];
                    if (curve is object && curve.IsValid && curve.IsClosed)
                    {
                        // When there are several loops, clockwise ones (negative orientation) are
                        // reversed so every loop runs the same way about the plane. A single loop
                        // is left as it is.
                        if (xsectCurves.Length > 1 && curve.ClosedCurveOrientation(plane) < 0)
                            curve.Reverse();
                        onlyClosed.Add(curve);
                    }
                }

                if (onlyClosed.Count == 0) return;

                // Without a section style the fill is a solid pattern with rotation 0 and scale 1.
                var pattern = sectionStyle?.HatchPattern ?? (ModelHatchPattern)HatchPattern.Defaults.Solid;
                var hatchObjs = Hatch.Create(onlyClosed, -1, sectionStyle?.HatchRotation ?? 0, sectionStyle?.HatchScale ?? 1, tol);
                // If Hatch.Create returns null, no hatches are added.
                if (hatchObjs is null) return;
                hatchObjs.ToList().ForEach(hatch =>
                {
                    // Like the curves, each hatch keeps the object's attributes and takes the
                    // chosen pattern together with the hatch display and drafting.
                    var state = ((ModelContent)obj).ToAttributes(false, false) as ModelObject.Attributes;
                    state.Geometry = new Grasshopper.Kernel.Types.GH_Hatch(hatch, pattern);
                    state.Display = hatchDisplay;
                    state.Drafting = hatchDrafting;
                    hatches.Add((ModelObject)state);
                });
            }
        }

        /// <summary>
        /// Either input failing to read stops the solve before any output is set.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int iDx = 0;
            if (!TryGetData(DA, inputs[iDx++].Param.Name, out ModelObject sectioner))
                return;
            if (!TryGetData(DA, inputs[iDx++].Param.Name, out ModelObject obj))
                return;

            // An output that has no parameter gets a null list, so ComputeSections skips the work
            // for it.
            var curvesOut = Params.IndexOfOutputParam(outputs[0].Param.Name) < 0 ? null : new List<ModelObject>();
            var hatchesOut = Params.IndexOfOutputParam(outputs[1].Param.Name) < 0 ? null : new List<ModelObject>();
            ComputeSections(obj, sectioner, Transform.Identity, curvesOut, hatchesOut);
            int jDx = 0;
            // jDx walks the outputs array in the same order as it is defined, curves first and
            // hatches second.
            TrySetDataList(DA, outputs[jDx++].Param.Name, () => curvesOut);
            TrySetDataList(DA, outputs[jDx++].Param.Name, () => hatchesOut);
        }
    }
}
