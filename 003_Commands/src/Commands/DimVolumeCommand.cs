/*
 * Prompts for a closed object through a filtered getter, then adds a text or leader annotation
 * whose content is a Volume field expression naming the picked object's id. The outer loop
 * rebuilds the getter after each option click or empty-id pick. It exits with break once an
 * annotation is placed, the placement input fails, or selection ends. Unlike DimCurveLength, the
 * Text/Leader choice starts as Leader on every run and is not saved. Leader creation writes a
 * version 1 history record in slots 100, 200 and 201. ReplayHistory reads that record to move the
 * leader's plane origin to the stored point. OnlySolidsGetter decides which geometry the picker
 * accepts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    /// <summary>
    /// Visually displays the volume of the selected solid in a text or leader form.
    /// </summary>
    [System.Runtime.InteropServices.Guid("d8a8476c-16e4-3d2a-ac45-4fbd68142fea")]
    public class DimVolumeCommand : Command
    {
        /// <returns>The command name as it appears on the Rhino command list.</returns>
        public override string EnglishName
        {
            get { return LOC.COMMANDNAME("DimVolume"); }
        }

        /// <summary>
        /// Called by Rhino when the user wants to run the command.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rc = Result.Failure;
            // Starts as Leader on every run; the choice only carries between passes of the loop
            // below.
            bool make_leader = true;
            while (true)
            {
                // The getter is disposed at the end of every pass, so each option click builds a
                // new one seeded with the toggle's current value.
                using(var go = new OnlySolidsGetter())
                {
                    go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select solid extrusion, surface, polysurface, mesh, or SubD", 2134));
                    OptionToggle makeLeaderToggle = new OptionToggle(make_leader, Rhino.UI.Localization.LocalizeCommandOptionValue("Text", 1415), Rhino.UI.Localization.LocalizeCommandOptionValue("Leader", 1417));
                    var toggleTypeIndex = go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Type", 1414), ref makeLeaderToggle);
                    go.InactiveDetailPickEnabled = true;
                    go.LockedObjectSelect = true;
                    Rhino.Input.GetResult get_rc = go.Get();
                    if (get_rc == Rhino.Input.GetResult.Option)
                    {
                        if (toggleTypeIndex == go.Option().Index)
                            make_leader = makeLeaderToggle.CurrentValue;
                    }
                    else if (get_rc == Rhino.Input.GetResult.Object)
                    {
                        using(Rhino.DocObjects.ObjRef obj_ref = go.Object(0))
                        {
                            if (null != obj_ref)
                            {
                                var id = obj_ref.ObjectId;
                                // An object without an id cannot be named in the field, so the
                                // selection is cleared and the prompt repeats.
                                if (id == Guid.Empty)
                                {
                                    doc.Objects.UnselectAll();
                                    doc.Views.Redraw();
                                    continue;
                                }

                                // The field is evaluated from the object id, for example
                                // "%<Volume("<id>")>%".
                                var s = string.Format("%<Volume(\"{0}\")>%", id);
                                var brep = obj_ref.Brep();
                                // Open breps are checked for orientability; a non-orientable one,
                                // the same case the filter admits as solid, gets a second "True"
                                // argument in the field expression.
                                if (brep != null && !brep.IsSolid)
                                {
                                    bool dummy1, orientable;
                                    // Only the orientable flag is used; the first out value is
                                    // discarded.
                                    brep.IsOrientedManifold(out dummy1, out orientable);
                                    if (!orientable)
                                        s = string.Format("%<Volume(\"{0}\",\"True\")>%", id);
                                }

                                var plane = new Plane(Plane.WorldXY);
                                var dim_style = doc.DimStyles.Current;

                                if (make_leader)
                                {
                                    var points = new List<Point3d>();
                                    var get_nc = new GetNC();
                                    ObjRef plane_surface_ref = null;
                                    // GetCurve supplies the leader plane, its vertices and,
                                    // possibly, a reference to the surface the first point lies
                                    // on.
                                    rc = get_nc.GetCurve(ref plane, ref points, ref plane_surface_ref, doc, mode);
                                    // break leaves the outer loop, with rc keeping whatever
                                    // GetCurve returned.
                                    if (rc != Rhino.Commands.Result.Success || 1 >= points.Count)
                                        break;

                                    var leader = Leader.Create(s, plane, dim_style, points.ToArray());

                                    // Recording is forced on so the history record can be
                                    // attached, then restored to the saved value after AddLeader.
                                    var recording_enabled = Rhino.ApplicationSettings.HistorySettings.RecordingEnabled;
                                    if (!recording_enabled)
                                        Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = true;
                                    Rhino.DocObjects.HistoryRecord history = null;
                                    if (null != plane_surface_ref)
                                    {
                                        // Version 1 must match ReplayHistory; slot 100 holds the
                                        // first leader point on the surface, and a failed store
                                        // drops history entirely.
                                        history = new Rhino.DocObjects.HistoryRecord(this, 1);
                                        if (!history.SetPoint3dOnObject(100, plane_surface_ref, points[0]))
                                            history = null;
                                        else
                                        {
                                            // A positive serial number means the pick was made
                                            // through a detail; slot 201 holds its Guid, which
                                            // replay uses to map the point to page space.
                                            var detail_view_serial_number = plane_surface_ref.SelectionViewDetailSerialNumber();
                                            if (0 < detail_view_serial_number)
                                            {
                                                var detail_view = doc.Objects.Find(detail_view_serial_number);
                                                if (null != detail_view)
                                                {
                                                    var detail_view_ref = new ObjRef(detail_view);
                                                    history.SetObjRef(200, detail_view_ref);
                                                    history.SetGuid(201, detail_view.Id);
                                                }
                                            }
                                        }
                                    }

                                    doc.Objects.AddLeader(leader, null, history, false);
                                    Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = recording_enabled;
                                    rc = Rhino.Commands.Result.Success;
                                    // Leaves the loop; the using blocks dispose obj_ref and the
                                    // getter on the way out.
                                    break;
                                }

                                // Reached only for Text output, because the leader branch always
                                // breaks out before this point.
                                var text = TextEntity.Create(s, Plane.WorldXY, dim_style, false, 0.0, 0.0);
                                using (var getpoint = new GetPoint())
                                {
                                    getpoint.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text position", 2192));
                                    getpoint.Get();
                                    rc = getpoint.CommandResult();
                                    if (rc == Rhino.Commands.Result.Success)
                                    {
                                        // The text lies on the picked view's construction plane,
                                        // moved to the picked point.
                                        plane = getpoint.View().ActiveViewport.ConstructionPlane();
                                        plane.UpdateEquation();
                                        plane.Origin = getpoint.Point();
                                        text.Plane = plane;
                                        doc.Objects.AddText(text, null);
                                    }
                                }
                            }
                        }
                        // Any object result ends the loop, whether the annotation was placed,
                        // placement was cancelled, or obj_ref was null.
                        break;
                    }
                    else
                    {
                        // A non-option, non-object result (cancel, nothing and so on) ends the
                        // command with the getter's result.
                        rc = go.CommandResult();
                        break;
                    }
                }
            }
            doc.Views.Redraw();
            return rc;
        }

        /// <summary>
        /// Moves the leader to follow the point stored in slot 100, after rejecting any history
        /// version other than 1 and any unset point.
        /// </summary>
        protected override bool ReplayHistory(Rhino.DocObjects.ReplayHistoryData replay)
        {
            if(1 != replay.HistoryVersion)
                return false;

            Point3d p;
            if (!replay.TryGetPoint3dOnObject(100, out p))
                return false;
            if (Point3d.Unset == p)
                return false;

            Guid detail_view_id = Guid.Empty;
            // Slot 201 is optional; when it is missing or its detail no longer exists, the point
            // is used in world coordinates.
            replay.TryGetGuid(201, out detail_view_id);
            if (Guid.Empty != detail_view_id)
            {
                var detail_view = replay.Document.Objects.Find(detail_view_id) as Rhino.DocObjects.DetailViewObject;
                if (null != detail_view)
                {
                    var xform = detail_view.WorldToPageTransform;
                    p.Transform(xform);
                }
            }

            // Results[0] is the leader that was added with this history record; if it is not a
            // leader, replay fails.
            var leader_object = replay.Results[0].ExistingObject as Rhino.DocObjects.LeaderObject;
            if (null == leader_object)
                return false;

            var leader = leader_object.Geometry as Leader;
            // Only the plane origin moves, so the leader keeps its orientation and its points
            // relative to the plane.
            var plane = leader.Plane;
            plane.Origin = p;
            leader.Plane = plane;

            replay.Results[0].UpdateToLeader(leader, null);
            return true;
        }

        
        /// <summary>
        /// Object getter whose filter limits picking to closed or solid geometry.
        /// </summary>
        class OnlySolidsGetter : GetObject
        {
            /// <summary>
            /// Checks each candidate by type. Extrusions and SubDs pass when IsSolid is true. Breps
            /// pass when solid or non-orientable, other surfaces when IsSolid is true, and meshes
            /// when closed; all other geometry is rejected. Extrusion is tested before Surface
            /// because in RhinoCommon it is also a Surface.
            /// </summary>
            public override bool CustomGeometryFilter(Rhino.DocObjects.RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
            {
                var extrusion = geometry as Extrusion;

                if (extrusion != null)
                {
                    return extrusion.IsSolid;
                }

                if (geometry is Brep brep)
                {
                    bool solid = brep.IsSolid;
                    if (!solid)
                    {
                        // The manifold flag is discarded; only orientability decides whether an
                        // open brep is accepted.
                        brep.IsOrientedManifold(out var manifold, out var orientable);
                        if (!orientable)
                            solid = true;
                    }
                    return solid;
                }
                

                if (geometry is SubD subd)
                    return subd.IsSolid;


                if (geometry is Surface surface)
                    return surface.IsSolid;
                
                if (geometry is Mesh mesh)
                    return mesh.IsClosed;
                
                return false;
            }
        }
    }
}
