/*
 * Declares a component that queries a Rhino document for objects, with Name, Layer, Locked, Hidden
 * and Page inputs and one general output plus eleven type-specific outputs. Each output definition
 * carries an ObjectType tag, and BeforeSolveInstance ORs together the tags of the outputs
 * currently on the component to form ObjectTypeFilter. AddModelHandlers subscribes to object and
 * layer table events. The object events are funnelled into ObjectTableEvent, and layer events go
 * to OnLayerTableEvent. Both compare the changed items against the current Name and Layer filter
 * strings and call DocumentModified only on a match, and RemoveModelHandlers detaches the same set
 * of handlers.
 */
using System;
using System.Drawing;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes.Components
{
    public class QueryModelObjects : QueryModelComponent
    {
        /// <summary>
        /// Input order matters, because the event handlers read Params.Input[0] as the Name filter
        /// and Params.Input[1] as the Layer filter. Name and Layer default to "*", Locked and
        /// Hidden default to true, and Page is optional with no default.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        [
            new ParamDefinition(new Param_String
            {
                Name = @"Name",
                NickName = @"N",
                Description = @"An optional geometry name filter. A wildcard (*) input will return all available geometry."
            }.SetDefaultValue<GH_String>("*"), ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = @"Layer",
                NickName = @"L",
                Description = @"An optional layer name filter. A wildcard (*) input will return all available geometry."
            }.SetDefaultValue<GH_String>("*"), ParamRelevance.Binding),
            new ParamDefinition(new Param_Boolean
            {
                Name = @"Locked",
                NickName = @"Lo",
                Description = @"Include locked objects."
            }.SetDefaultValue<GH_Boolean>(true), ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = @"Hidden",
                NickName = @"Ho",
                Description = @"Include hidden objects."
            }.SetDefaultValue<GH_Boolean>(true), ParamRelevance.Primary),
            new ParamDefinition(new Param_PageLayout
            {
                Name = @"Page",
                NickName = @"P",
                Description = "An optional page filter. Keep it empty to get all available model geometry.",
                Optional = true
            }, ParamRelevance.Secondary)
        ];

        /// <summary>
        /// The trailing ObjectType value of each entry becomes its Tag and is read back in
        /// BeforeSolveInstance. The general Objects output carries the union of every type used by
        /// the outputs below, and Breps covers both Brep and Extrusion objects.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        [
            new(new Param_ModelObject
            {
                Name = @"Objects",
                NickName = @"O",
                Description = @"The resultant list of available rhino objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Binding,
                ObjectType.Point | ObjectType.PointSet | ObjectType.Curve | ObjectType.Surface |
                ObjectType.Brep | ObjectType.Mesh | ObjectType.Annotation | ObjectType.InstanceReference |
                ObjectType.TextDot | ObjectType.Hatch | ObjectType.SubD | ObjectType.Extrusion),
            new(new Param_ModelObject
            {
                Name = @"Block Instances",
                NickName = @"Bi",
                Description = @"The resultant list of available block instances.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.InstanceReference),
            new(new Param_ModelObject
            {
                Name = @"Points",
                NickName = @"P",
                Description = @"The resultant list of available point objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Point),
            new(new Param_ModelObject
            {
                Name = @"Point Clouds",
                NickName = @"Pc",
                Description = @"The resultant list of available point cloud objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.PointSet),
            new(new Param_ModelObject
            {
                Name = @"Curves",
                NickName = @"C",
                Description = @"The resultant list of available curve objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Curve),
            new(new Param_ModelObject
            {
                Name = @"Surfaces",
                NickName = @"S",
                Description = @"The resultant list of available surface objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Surface),
            new(new Param_ModelObject
            {
                Name = @"Breps",
                NickName = @"B",
                Description = @"The resultant list of available brep objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Brep|ObjectType.Extrusion),
            new(new Param_ModelObject
            {
                Name = @"SubD",
                NickName = @"Sd",
                Description = @"The resultant list of available subd objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.SubD),
            new(new Param_ModelObject
            {
                Name = @"Meshes",
                NickName = @"M",
                Description = @"The resultant list of available mesh objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Mesh),
            new(new Param_ModelObject
            {
                Name = @"Hatches",
                NickName = @"H",
                Description = @"The resultant list of available hatch objects.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Hatch),
            new(new Param_ModelObject
            {
                Name = @"Text Dots",
                NickName = @"Td",
                Description = @"The resultant list of available text dots.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.TextDot),
            new(new Param_ModelObject
            {
                Name = @"Annotations",
                NickName = @"A",
                Description = @"The resultant list of available annotations.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary, ObjectType.Annotation)
        ];

        public override GH_Exposure Exposure => GH_Exposure.primary;
        /// <summary>
        /// Grasshopper identifies the component in saved files by this id, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{3ED98048-ED09-41EF-B378-74C60C8D3E9A}");
        protected override Bitmap Icon => UIUtility.LoadSVG("QueryGeometry");

        public QueryModelObjects()
          : base("Query Model Objects", "Objects",
              "Query a Rhino document for all available rhino objects",
              ModuleOptions.ComponentsCategory, ModuleOptions.ObjectsSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Holds the union of the ObjectType tags of the outputs currently present, and is rebuilt
        /// before each solution.
        /// </summary>
        private ObjectType ObjectTypeFilter { get; set; }

        protected override void BeforeSolveInstance()
        {
            var flags = ObjectType.None;
            // Example: with only the Curves and Breps outputs present, the flags become Curve |
            // Brep | Extrusion. Whenever Objects is present, its tag alone already covers every
            // listed type.
            foreach (var output in outputs)
            {
                // An output that has been removed from the component gives -1 here, so its type is
                // left out of the filter.
                if (Params.IndexOfOutputParam(output.Param.Name) != -1)
                {
                    // Every entry in outputs carries an ObjectType tag, so this cast never meets a
                    // null.
                    flags |= (ObjectType)output.Tag!;
                }
            }

            ObjectTypeFilter = flags;

            base.BeforeSolveInstance();
        }

        protected override void AddModelHandlers()
        {
            base.AddModelHandlers();

            // Adds and undeletes arrive as new objects, and deletes arrive as old objects.
            // Replacements supply both, and attribute edits supply the object plus its previous
            // attributes. ObjectTableEvent handles all of them through the same checks.
            RhinoDoc.AddRhinoObject += OnObjectAdded;
            RhinoDoc.DeleteRhinoObject += OnObjectDeleted;
            RhinoDoc.UndeleteRhinoObject += OnObjectUndeleted;
            RhinoDoc.ReplaceRhinoObject += OnObjectReplaced;
            RhinoDoc.ModifyObjectAttributes += OnObjectAttributesModified;
            // Layer changes can move objects into or out of the Layer filter without raising any
            // object event.
            RhinoDoc.LayerTableEvent += OnLayerTableEvent;
        }

        protected override void RemoveModelHandlers()
        {
            // Every subscription made in AddModelHandlers is removed here. Repeated add and remove
            // cycles therefore do not stack handlers, which would otherwise be invoked once per
            // extra subscription.
            base.RemoveModelHandlers();

            RhinoDoc.AddRhinoObject -= OnObjectAdded;
            RhinoDoc.DeleteRhinoObject -= OnObjectDeleted;
            RhinoDoc.UndeleteRhinoObject -= OnObjectUndeleted;
            RhinoDoc.ReplaceRhinoObject -= OnObjectReplaced;
            RhinoDoc.ModifyObjectAttributes -= OnObjectAttributesModified;
            RhinoDoc.LayerTableEvent -= OnLayerTableEvent;
        }

        private void OnObjectAdded(object sender, RhinoObjectEventArgs e)
        {
            ObjectTableEvent(sender, e.TheObject, null, null);
        }

        private void OnObjectDeleted(object sender, RhinoObjectEventArgs e)
        {
            ObjectTableEvent(sender, null, e.TheObject, null);
        }

        private void OnObjectUndeleted(object sender, RhinoObjectEventArgs e)
        {
            ObjectTableEvent(sender, e.TheObject, null, null);
        }

        private void OnObjectReplaced(object sender, RhinoReplaceObjectEventArgs e)
        {
            ObjectTableEvent(sender, e.NewRhinoObject, e.OldRhinoObject, null);
        }

        private void OnObjectAttributesModified(object sender, RhinoModifyObjectAttributesEventArgs e)
        {
            ObjectTableEvent(sender, e.RhinoObject, null, e.OldAttributes);
        }

        /// <summary>
        /// Decides whether a single object change could alter the output. The change must match
        /// some Name filter string and, independently, some Layer filter string, through the new
        /// object, the old object or the old attributes. If either input holds no non-null strings,
        /// its flag stays false and no refresh happens.
        /// </summary>
        private void ObjectTableEvent(object sender,
            RhinoObject newObj,
            RhinoObject oldObj,
            ObjectAttributes oldAttr)
        {
            // AllData(true) skips null items. Both inputs are string parameters, so each remaining
            // item is cast to GH_String.
            var nameData = Params.Input[0].VolatileData.AllData(true);
            var layerData = Params.Input[1].VolatileData.AllData(true);
            var nameMatch = false;
            var layerMatch = false;
            foreach (IGH_Goo filter_goo in nameData)
            {
                // Each loop stops at the first match. Checking the old attributes as well catches
                // a matching object that is renamed to a name outside the filter, so it still
                // leaves the output.
                if (newObj is not null && PassFilter(newObj, ((GH_String)filter_goo).Value))
                {
                    nameMatch = true;
                    break;
                }

                if (oldObj is not null && PassFilter(oldObj, ((GH_String)filter_goo).Value))
                {
                    nameMatch = true;
                    break;
                }

                if (oldAttr is not null && PassFilter(oldAttr, ((GH_String)filter_goo).Value))
                {
                    nameMatch = true;
                    break;
                }
            }

            foreach (IGH_Goo filter_goo in layerData)
            {
                // A layer is looked up by the object's layer index in that object's own document.
                if (newObj is not null &&
                    PassFilter(newObj.Document.Layers[newObj.Attributes.LayerIndex], ((GH_String)filter_goo).Value))
                {
                    layerMatch = true;
                    break;
                }

                if (oldObj is not null &&
                    PassFilter(oldObj.Document.Layers[oldObj.Attributes.LayerIndex], ((GH_String)filter_goo).Value))
                {
                    layerMatch = true;
                    break;
                }

                // ObjectAttributes carries only a layer index, so the layer is resolved in
                // newObj's document. In the attribute-modified path newObj is the edited object
                // and is always set. Example: moving an object from a matching layer to a
                // non-matching one fails the newObj test but passes here.
                if (oldAttr is not null &&
                    PassFilter(newObj.Document.Layers[oldAttr.LayerIndex], ((GH_String)filter_goo).Value))
                {
                    layerMatch = true;
                    break;
                }
            }

            if (nameMatch && layerMatch)
            {
                // For deletions newObj is null, so the document is taken from the old object.
                DocumentModified(newObj?.Document ?? oldObj?.Document);
            }
        }

        private void OnLayerTableEvent(object sender, LayerTableEventArgs e)
        {
            // Event types that come after Modified in the enum are ignored.
            if (e.EventType > LayerTableEventType.Modified)
            {
                return;
            }

            // Only the Layer filter is checked here. A layer change refreshes the output whenever
            // the layer matches, before or after the change, whatever the Name filter holds.
            var data = Params.Input[1].VolatileData.AllData(true);
            foreach (IGH_Goo filter_goo in data)
            {
                if (PassFilter(e.NewState, ((GH_String)filter_goo).Value) ||
                    e.OldState != null && PassFilter(e.OldState, ((GH_String)filter_goo).Value))
                {
                    DocumentModified(e.Document);
                    return;
                }
            }
        }
    }
}
