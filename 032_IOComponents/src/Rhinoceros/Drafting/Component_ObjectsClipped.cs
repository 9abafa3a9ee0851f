/*
 * Builds a clipping plane whose participation settings control which model objects and layers it
 * clips. SolveInstance reads an optional plane, a filter mode and lists of objects and layers.
 * When any of the last three is supplied, it copies the plane, or creates a small one if none was
 * given. It then sets the participation mode from the filter and turns objects into ids and layers
 * into indices in the active document, writing them into the copy. The outputs are read back from
 * the resulting plane, so they show its stored settings rather than echoing the inputs.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using IOComponents.Properties;
using Rhino.Geometry;
using Rhino;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.DocObjects;
using Grasshopper;

namespace IOComponents.Rhinoceros.Drafting
{
    public class Component_ObjectsClipped : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these with a running index and expects a plane, a filter, objects
        /// and layers in this order, so entries here and the reads there must change together.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ClippingPlane
            {
                Name = "Clipping Plane",
                NickName = "Cp",
                Description = "The Rhino clipping plane",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer
            {
                Name = "Clip Filter",
                NickName = "Cf",
                Description =
				"Clipping Filter: \r\n" +
				$"{(int)ClippingFilter.All}) All - All model objects clipped\r\n" +
				$"{(int)ClippingFilter.IncludeSelected}) Include Selected - Clipping applies only to objects explicitly added through the Objects or Layers inputs.\r\n" +
				$"{(int)ClippingFilter.ExcludeSelected}) Exclude Selected - Clipping will exclude any objects explicitly added through the Objects or Layers inputs.",
                Optional = true,
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject
            {
                Name = "Objects",
                NickName = "O",
                Description = "Model objects to be included or excluded during clipping. See Objects Clipped input for more information.",
                Optional = true,
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ModelLayer
            {
                Name = "Layers",
                NickName = "L",
                Description = "Model objects on these layers will be included or excluded during clipping. See Objects Clipped input for more information.",
                Optional = true,
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Each entry is paired, in order, with one TrySetData or TrySetDataList call at the end of
        /// SolveInstance, so reordering here means reordering those calls.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ClippingPlane
            {
                Name = "Clipping Plane",
                NickName = "Cp",
                Description = "The Rhino clipping plane",
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer
            {
                Name = "Clip Filter",
                NickName = "Cf",
                Description =
				"Clipping Filter: \r\n" +
				$"{(int)ClippingFilter.All}) All - All model objects clipped\r\n" +
				$"{(int)ClippingFilter.IncludeSelected}) Include Selected - Clipping applies only to objects explicitly added through the Objects or Layers inputs.\r\n" +
				$"{(int)ClippingFilter.ExcludeSelected}) Exclude Selected - Clipping will exclude any objects explicitly added through the Objects or Layers inputs.",
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelObject
            {
                Name = "Objects",
                NickName = "O",
                Description = "Model objects to be included or excluded during clipping. See Objects Clipped input for more information.",
                Access = GH_ParamAccess.list,
                Hidden = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_ModelLayer
            {
                Name = "Layers",
                NickName = "L",
                Description = "Model objects on these layers will be included or excluded during clipping. See Objects Clipped input for more information.",
                Access = GH_ParamAccess.list,
            }, ParamRelevance.Primary),
        };

        public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{0d3a1006-66d9-4f82-b6ca-5e845599b7a4}");

        protected override Bitmap Icon => Resources.ClipObjects_24x24;

        public Component_ObjectsClipped()
        : base
        (
            "Objects Clipped",
            "Objects Clipped",
            "Specify which objects and/or layers should be affected by a clipping plane",
            ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory
        )
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Looks up the Clip Filter input by name and gives it the three filter names as named
        /// values. Clearing first keeps repeated maintenance calls from adding duplicates. If the
        /// input is absent or is not an integer parameter, nothing is changed.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
			base.VariableParameterMaintenance();

			// Filter
			{
				var index = Params.IndexOfInputParam("Clip Filter");

				if (index >= 0)
				{
					var filter = Params.Input[index] as global::Grasshopper.Kernel.Parameters.Param_Integer;

					if (filter != null)
					{
                        filter.ClearNamedValues();
                        filter.AddNamedValue("All", (int)ClippingFilter.All);
                        filter.AddNamedValue("Include Selected", (int)ClippingFilter.IncludeSelected);
                        filter.AddNamedValue("Exclude Selected", (int)ClippingFilter.ExcludeSelected);
					}
				}
			}
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int _i = 0;

            #region Inputs
            if (!this.TryGetData(DA, inputs[_i++].Param.Name, out GH_ClippingPlane clippingPlane)) { return; }
            // The filter is nullable; with no value the participation mode and exclude flag copied
            // from the incoming plane are left as they were.
            if (!this.TryGetData(DA, inputs[_i++].Param.Name, out ClippingFilter? filter)) { return; }
            if (!this.TryGetDataList(DA, inputs[_i++].Param.Name, out ModelObject[] objects)) { return; }
            if (!this.TryGetDataList(DA, inputs[_i++].Param.Name, out ModelLayer[] layers)) { return; }
            #endregion

            // When this branch is skipped, the incoming plane, possibly null, reaches the outputs
            // exactly as received.
            if (AnyHasValue(filter, objects, layers))
            {
                // A number that names no ClippingFilter member, such as 7, stops the solve with an
                // error and sets no outputs.
                if (filter.HasValue && !Enum.IsDefined(typeof(ClippingFilter), filter))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filter}' is not a valid clipping filter value");
                    return;
                }

                // Working on a duplicate leaves the incoming plane untouched. With no plane given,
                // a 1 by 1 square centred on the world origin in the XY plane is made, so a
                // filter, objects or layers alone still yield a plane.
                var clippingPlaneOutput = clippingPlane?.DuplicateClippingPlane()
                    ?? new GH_ClippingPlane(new ClippingPlaneSurface(new PlaneSurface(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5))));
                // Clearing the reference id keeps the output from carrying the id of the document
                // object the input came from.
                clippingPlaneOutput.ReferenceID = Guid.Empty;

                // All switches the participation lists off. Both selective modes switch them on,
                // and the choice between including and excluding is made later through the exclude
                // flag.
                if (filter.HasValue)
                {
                    switch (filter.Value)
                    {
                        case ClippingFilter.All:
                            clippingPlaneOutput.Value.ParticipationListsEnabled = false;
                            break;

                        case ClippingFilter.ExcludeSelected:
                        case ClippingFilter.IncludeSelected:
                            clippingPlaneOutput.Value.ParticipationListsEnabled = true;
                            break;
                    }
                }

                // These stay null unless the matching input list was read, which the merge below
                // relies on to keep stored lists for missing inputs.
                Guid[] objectIds = null;
                int[] layerIndices = null;

                if (objects != null)
                {
                    List<Guid> ids = new List<Guid>();

                    foreach (var obj in objects.Where(x => x != null))
                    {
                        // Null entries are dropped silently. Objects without an id, such as
                        // geometry not yet added to the document, raise a warning and are skipped.
                        var id = obj.Id ?? Guid.Empty;

                        if (id == Guid.Empty)
                        {
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"The input '{obj}' has an empty Id and will be ignored. This '{obj}' must be added to the document before it can be assigned to this clipping plane.");
                        }
                        else
                        {
                            ids.Add(id);
                        }
                    }

                    objectIds = ids.ToArray();
                }

                if (layers != null)
                {
                    List<int> indices = new List<int>();

                    foreach (var layer in layers.Where(x => x != null))
                    {
                        var layerId = layer.Id;
                        // Participation stores layer indices, so each layer is resolved by id in
                        // the active document. A layer with no id, no match or index -1 raises a
                        // warning and is skipped.
                        var docLayer = layerId.HasValue ? Instances.ActiveRhinoDoc.Layers.FindId(layerId.Value) : null;

                        if (docLayer == null || docLayer.Index == -1)
                        {
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"The input layer '{layer}' is not found in the document and will be ignored. This '{layer}' layer must be added to the document before it can be assigned to this clipping plane.");
                        }
                        else
                        {
                            indices.Add(docLayer.Index);
                        }
                    }

                    layerIndices = indices.ToArray();
                }

                // Participation is rewritten only when at least one id or layer index survived.
                // Otherwise the copied lists and exclude flag stay as they were.
                if (objectIds?.Length > 0 || layerIndices?.Length > 0)
                {
                    // The stored lists are read first so that an input which was not supplied
                    // keeps its stored values in the call below.
                    clippingPlaneOutput.Value.GetClipParticipation(out var objectIdsIn, out var layerIndicesIn, out var excludeFlag);

                    if (filter.HasValue)
                    {
                        // Exclude Selected gives true and the other modes false. For All the value
                        // has no effect, because the lists were disabled above.
                        excludeFlag = filter == ClippingFilter.ExcludeSelected;
                    }

                    // An array stays null when its input is unconnected, so the stored list is
                    // kept for that input and only the supplied lists replace the stored ones.
                    clippingPlaneOutput.Value.SetClipParticipation(objectIds ?? objectIdsIn, layerIndices ?? layerIndicesIn, excludeFlag);
                }

                // Replacing the local makes the output section report the modified copy instead of
                // the input plane.
                clippingPlane = clippingPlaneOutput;
            }


            #region Outputs
            // This is null only when no plane came in and the branch above was skipped, in which
            // case no output is set.
            if (clippingPlane != null)
            {
                int _o = 0;

                this.TrySetData(DA, outputs[_o++].Param.Name, () => clippingPlane);

                // The mode is derived from the plane itself: lists disabled means All, otherwise
                // the stored exclude flag picks between the two selective modes.
                this.TrySetData(DA, outputs[_o++].Param.Name, () =>
                {
                    if (!clippingPlane.Value.ParticipationListsEnabled) { return ClippingFilter.All; }

                    clippingPlane.Value.GetClipParticipation(out _, out _, out var exclude);

                    return exclude ? ClippingFilter.ExcludeSelected : ClippingFilter.IncludeSelected;
                });

                // Stored ids are mapped back to document content, and ids that do not resolve to a
                // model object are dropped, so this list can be shorter than the stored one.
                this.TrySetDataList(DA, outputs[_o++].Param.Name, () =>
                {
                    clippingPlane.Value.GetClipParticipation(out var ids, out _, out _);

                    return ids.Select(id => ModelContent.FromId(Instances.ActiveRhinoDoc, id) as ModelObject).Where(x => x != null).ToList();
                });

                // Stored indices are resolved against the active document, and any index that
                // gives no layer is dropped.
                this.TrySetDataList(DA, outputs[_o++].Param.Name, () =>
                {
                    clippingPlane.Value.GetClipParticipation(out _, out var indices, out _);

                    return indices.Select(index => ModelLayer.FromIndex(Instances.ActiveRhinoDoc, index)).Where(x => x != null).ToList();
                });
            }
            #endregion
        }
    }
}
