/*
 * A Grasshopper component that takes a clipping plane and a model object, and returns slabs of
 * that object cut by the plane. AddRecords walks the input, descending through instance references
 * and combining their transforms. It registers each usable geometry with a ClippingDrawingInputs
 * collection, and records the source object and its parent chain in two parallel lists.
 * SolveInstance shifts the plane to the middle of the thickness interval and calls
 * ClippingDrawing.CreateSlices. It then uses the returned record indices to look up each slice's
 * source, so SliceAttributes can copy that source's attributes onto the slice.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using static Grasshopper.Rhinoceros.ModelContent;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Drafting
{
    public class Component_ExtractSlices : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs;
        private static readonly ParamDefinition[] outputs;

        static Component_ExtractSlices()
        {
            // SolveInstance reads these by position, so the order clipping plane, objects,
            // thickness must match the inputIndex sequence there.
            inputs = new[]
            {
                new ParamDefinition(new Param_ModelObject
                {
                    Name = "Clipping Plane",
                    NickName = "Cp",
                    Description = "The clipping plane used to extract the slices"
                }, ParamRelevance.Binding),

                new ParamDefinition(new Param_ModelObject
                {
                    Name = "Objects",
                    NickName = "O",
                    Description = "The model objects to be clipped"
                }, ParamRelevance.Binding),

                new ParamDefinition(new Param_Interval
                {
                    Name = "Thickness",
                    NickName = "T",
                    Description =
                        "The slice thickness. If the thickness is 0.0, "
                        + "the result is a planar slice. If it is greater than 0.0, "
                        + "a 3D solid is returned. If left empty, the depth value "
                        + "assigned to the clipping plane will be used.",
                    Optional = true
                }, ParamRelevance.Binding),
            };

            outputs = new[]
            {
                new ParamDefinition(new Param_ModelObject
                {
                    Name = "Slices",
                    NickName = "S",
                    Description = "The 3D slice of each clipped section",
                    Access = GH_ParamAccess.list
                }, ParamRelevance.Binding)
            };
        }

        public Component_ExtractSlices()
            : base(
                "Extract Slices",
                "Extract Slices",
                "Extract 3D slices from the objects clipped by a clipping plane.",
                ModuleOptions.ComponentsCategory,
                ModuleOptions.DraftingSubcategory)
        { }

        public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new("{dae44689-2a6c-4205-a02e-1be384f08f9f}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.ExtractClippingSlices_24x24;
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Flattens obj into records depth-first. Nested block instances add their definition
        /// objects with the accumulated transform. Clipping planes themselves are excluded so the
        /// sectioner is never sliced.
        /// </summary>
        static void AddRecords(
            ClippingDrawingInputs records,
            ModelObject obj,
            Transform xform,
            ModelObject[] parents,
            List<ModelObject> sources,
            List<ModelObject[]> parentsOf)
        {
            var geometry = obj?.Geometry;
            if (geometry is null or GH_ClippingPlane)
                return;

            if (geometry is GH_InstanceReference reference)
            {
                var objects = reference.InstanceDefinition?.Objects;
                if (objects is null)
                    return;

                // The outer transform is applied after the instance's own placement, so nested
                // instances compose from the outside in.
                var instanceXform = xform * reference.ModelTransform;
                // Children receive a parent chain extended with this instance, which
                // SliceAttributes later uses to resolve inherited attributes.
                var descendantParents = Component_CreateClippingDrawing.Descend(parents, obj);
                foreach (var child in objects)
                    AddRecords(records, child, instanceXform, descendantParents, sources, parentsOf);

                return;
            }

            var geometryBase = GH_Convert.ToGeometryBase(obj.Geometry);
            if (geometryBase is null or ClippingPlaneSurface)
                return;

            // sources and parentsOf grow only when the record is accepted. This keeps them aligned
            // with the record indices that CreateSlices reports.
            if (records.Add(geometryBase, xform) < 0)
                return;

            sources.Add(obj);
            parentsOf.Add(parents);
        }

        /// <summary>
        /// Builds the attributes for one slice from its source object. For objects reached through
        /// instances, it also resolves attributes and materials that the source inherits from its
        /// parents.
        /// </summary>
        static ModelObject.Attributes SliceAttributes(
            ModelObject source,
            ModelObject[] parents,
            ModelObject sectioner)
        {
            // Falls back to empty attributes when the source is null or converts to nothing.
            var attributes = ((Grasshopper.Rhinoceros.ModelContent)source)?.ToAttributes(false, false) as ModelObject.Attributes ?? new ModelObject.Attributes();
            // Top-level objects have no parent chain, so their own attributes are used unchanged.
            if (parents is null)
                return attributes;

            Component_CreateClippingDrawing.ResolveParentSources(source, attributes, parents, sectioner);

            var render = attributes.Render;
            // A slice stands outside the block it came from, so a parent-derived material is
            // replaced with the effective material resolved through the parent chain, marked as
            // the object's own.
            if (render?.Material is { Source: ObjectMaterialSource.MaterialFromParent })
            {
                var materialInput = render.ToAttributes();
                materialInput.Material = new ObjectRenderMaterial.Value(
                    ObjectMaterialSource.MaterialFromObject,
                    source.EffectiveRenderMaterial(parents));
                attributes.Render = (ObjectRender)materialInput;
            }

            return attributes;
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelObject sectionerInput))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelObject geometryInput))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Interval? optionThickness))
                return;

            // Rejects a missing, non-clipping-plane or invalid sectioner before any geometry is
            // collected.
            if (sectionerInput?.Geometry is not GH_ClippingPlane { Value: { IsValid: true } } clippingPlane)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid clipping plane.");
                return;
            }

            var sectioner = clippingPlane.Value;
            // With no thickness input, the interval runs from 0 to the plane's depth, or is 0 to 0
            // when depth is disabled. For example, depth 5 gives 0 to 5.
            var thickness = optionThickness ?? new Interval(0.0, sectioner.PlaneDepthEnabled ? sectioner.PlaneDepth : 0.0);
            var plane = sectioner.Plane;
            // The cut plane sits at the interval midpoint. For 0 to 5 it moves 2.5 along the
            // normal, and for -2 to 4 it moves 1.
            plane.Translate(plane.Normal * thickness.Mid);

            // Uses the active document's absolute tolerance, or a small fixed epsilon when no
            // document is open.
            var tolerance = Grasshopper.Instances.ActiveRhinoDoc?.ModelAbsoluteTolerance ?? RhinoMath.SqrtEpsilon;
            var slices = new List<ModelObject>();
            var sources = new List<ModelObject>();
            var parentsOf = new List<ModelObject[]>();

            // records is disposed when the block ends, after the slice geometries have been
            // produced from it.
            using (var records = new ClippingDrawingInputs())
            {
                AddRecords(records, geometryInput, Transform.Identity, parents: null, sources, parentsOf);

                if (records.Count > 0)
                {
                    // Math.Abs keeps the thickness positive for a reversed interval. For example,
                    // 4 to -2 gives 6. A length of 0 gives planar slices.
                    var sliceGeometries = ClippingDrawing.CreateSlices(
                        records,
                        plane,
                        Math.Abs(thickness.Length),
                        tolerance,
                        null,
                        CancellationToken.None,
                        out _,
                        out var recordIndices);

                    for (int i = 0; i < sliceGeometries.Length; i++)
                    {
                        // recordIndices maps each slice back to the record it was cut from, which
                        // is also the position of its source in sources and parentsOf.
                        int sourceIndex = recordIndices[i];
                        var attributes = SliceAttributes(
                            sources[sourceIndex],
                            parentsOf[sourceIndex],
                            sectionerInput);

                        // The slice geometry replaces the copied source geometry, while layer,
                        // material and other attributes are kept.
                        attributes.Geometry = GH_Convert.ToGeometricGoo(sliceGeometries[i]);
                        slices.Add((ModelObject)attributes);
                    }
                }
            }

            int outputIndex = 0;
            // slices is passed even when empty, so the output is set to an empty list when nothing
            // was collected or sliced.
            TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => slices);
        }
    }
}
