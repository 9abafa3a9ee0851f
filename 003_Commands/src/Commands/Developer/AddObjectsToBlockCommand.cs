/*
 * Appends picked document objects to the definition of a chosen block instance. RunCommand first
 * asks for one instance, refuses linked definitions and inverts the instance transform. It then
 * records that instance's id in m_rejectedBlockInstances, so GetObjectFilter, called during
 * GetMultipleObjects, keeps the instance out of the second pick. The definition's existing objects
 * and the picked geometry, mapped back into definition space, are combined and passed to
 * ModifyGeometry. The picked originals are deleted afterward. The rejection list is cleared at the
 * start of every run.
 */
using System.Collections.Generic;
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
    public class AddObjectsToBlockCommand : Command
    {
        public override string EnglishName { get { return LOC.COMMANDNAME("AddObjectsToBlock"); } }

        /// <summary>
        /// Lets the user pick objects with group selection on and preselection off, passing each
        /// candidate through filter. rhObjects stays null unless the pick succeeded with at least
        /// one object, so callers must check the returned result before using it.
        /// </summary>
        private Result GetMultipleObjects(string prompt, GetObjectGeometryFilter filter, out ObjRef[] rhObjects)
        {
            rhObjects = null;
            GetObject go = new GetObject();
            go.SetCommandPrompt(prompt);
            go.AcceptNothing(false);
            go.SetCustomGeometryFilter(filter);
            go.GroupSelect = true;
            go.DisablePreSelect();
            // A minimum of 1 and a maximum of 0 means at least one object with no upper limit.
            go.GetMultiple(1, 0);

            Result rc = go.CommandResult();
            if(rc == Result.Success && go.ObjectCount > 0)
                rhObjects = go.Objects();
            go.Dispose();
            
            return rc;
        }

        public AddObjectsToBlockCommand()
        {
        }

        /// <summary>
        /// Ids of block instances excluded from picking; RunCommand fills it and GetObjectFilter
        /// reads it.
        /// </summary>
        List<Guid> m_rejectedBlockInstances = new List<Guid>();
        private bool GetObjectFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
        {
            // Objects that are not instances pass. An instance passes only if its id is not in the
            // rejected list, so the target block cannot be picked for adding to itself.
            return !(rhObject is InstanceObject) || !m_rejectedBlockInstances.Contains(rhObject.Id);
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            m_rejectedBlockInstances.Clear();
            ObjRef objRef;
            Result rc = RhinoGet.GetOneObject(Localization.LocalizeString("Select block instance", 2267), false,
                ObjectType.InstanceReference, out objRef);
            if (rc != Result.Success)
                return rc;

            var instance = objRef.Object() as InstanceObject;
            if (instance == null)
                return Result.Failure;

            var idef = instance.InstanceDefinition;
            if (instance == null)
                return Result.Failure;

            if (idef.UpdateType == InstanceDefinitionUpdateType.Linked || idef.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Cannot add objects to embedded and linked block definitions.", 2526));
                return Result.Failure;
            }

            // The instance transform maps definition space to world space, and its inverse brings
            // picked world geometry into the definition's coordinates. A singular transform, such
            // as one with a zero scale, has no inverse, so the command stops.
            var xform = instance.InstanceXform;
            Transform inverse_xform;
            if (!xform.TryGetInverse(out inverse_xform))
                return Result.Failure;

            m_rejectedBlockInstances.Add(instance.Id);

            ObjRef[] rhObjects;
            rc = GetMultipleObjects(Localization.LocalizeString("Objects to add to block", 2268), GetObjectFilter, out rhObjects);
            if (rc != Result.Success)
                return Result.Cancel;

            List<GeometryBase> geometry = new List<GeometryBase>();
            List<ObjectAttributes> attributes = new List<ObjectAttributes>();
            // The definition's current objects go into the lists first, so the definition keeps
            // them alongside the new geometry.
            foreach (RhinoObject obj in instance.InstanceDefinition.GetObjects())
            {
                geometry.Add(obj.Geometry);
                attributes.Add(obj.Attributes);
            }
            foreach (ObjRef objref in rhObjects)
            {
                GeometryBase geom = objref.Geometry();
                // The geometry is duplicated so that transforming it leaves the document object
                // untouched. The geometry and attributes lists stay aligned by index.
                geom = geom.Duplicate();
                geom.Transform(inverse_xform);
                geometry.Add(geom);
                attributes.Add(objref.Object().Attributes);
            }
            if (!doc.InstanceDefinitions.ModifyGeometry(instance.InstanceDefinition.Index, geometry, attributes))
                return Result.Failure;
            doc.Objects.UnselectAll();
            // The originals are deleted only after ModifyGeometry succeeds, so a failed update
            // leaves them in place.
            foreach (ObjRef objref in rhObjects)
                doc.Objects.Delete(objref, false);

            // Every reference to the shared definition shows the added geometry. The toast appears
            // only for more than one reference: three references give "Geometry added to 3
            // blocks".
            InstanceObject[] updatedInstances = instance.InstanceDefinition.GetReferences(0);
            if (updatedInstances.Length > 1)
            {
              string plural = $"Geometry added to {updatedInstances.Length} blocks";
              doc.Views.ActiveView.ShowToast(plural);
            }

            doc.Objects.Select(new ObjRef(instance));
            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
