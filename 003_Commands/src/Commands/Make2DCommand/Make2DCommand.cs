/*
 * Runs a Rhino command that turns the selected objects into 2D hidden-line drawings. RunCommand
 * collects the selection, the views (active view first), the clipping planes and the active
 * viewport's near-plane rectangle, then builds a Make2DHelper from them. The user then edits a
 * Make2DProperties model, either in a dialog (RunInteractive) or through command-line options
 * (RunScript). Next it picks the chosen view, settles which stored rectangle the drawing registers
 * against, and for the chosen layout calls ComputeHld and then Draw2D once per projected view.
 * Finally it saves the model back to the command's Settings, the same store
 * Make2DProperties.FromSettings reads at the start of the next run.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics;

using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using System.Reflection;

namespace Commands.Commands.Make2DCommand
{
    /// <summary>
    /// Besides RunCommand, the class holds static helpers that pick viewports by name, projection
    /// and camera direction, compare rectangles edge by edge, and prompt for options and layer
    /// names.
    /// </summary>
    public class Make2DCommand : Command
    {
        /// <summary>
        /// This is the resource assembly passed to the LocalizeString and
        /// LocalizeCommandOptionValue calls that take one. Calls that pass only an id use the
        /// overload without it.
        /// </summary>
        private static readonly Assembly g_assembly = typeof(Make2DCommand).Assembly;

        /// <summary>
        /// The command name comes from LOC.COMMANDNAME rather than a plain literal.
        /// </summary>
        public override string EnglishName => LOC.COMMANDNAME("Make2D");

        /// <summary>
        /// Steps run in a fixed order: select objects, build the model and helper, edit options,
        /// resolve the view and its registration rectangle, push the final state with
        /// UpdateProperties, then compute and draw. Every failing ComputeHld writes its report and
        /// returns Cancel straight away, so views already drawn in that run stay in the document.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The GetObject stays alive until the end, because ObjectsWerePreselected is read
            // after drawing to decide whether to deselect the input.
            using (GetObject go = new GetObject())
            {
                RhinoView activeView = doc.Views.ActiveView;
                // The projection flag, near rectangle and display attributes below are all read
                // from the active viewport, so the command cannot go on without one.
                if (activeView?.ActiveViewport == null)
                    return Result.Failure;
                // The order of this list is the contract with model.ViewIndex, which is read back
                // as viewList[model.ViewIndex]. The active view sits at index 0 and the rest
                // follow in GetViewList order, skipping views with no viewport. For example, views
                // Top, Front and an active Perspective give [Perspective, Top, Front], so
                // ViewIndex 0 means the active view.
                var viewList = new List<RhinoView>();
                foreach (var view in doc.Views.GetViewList(ViewTypeFilter.All))
                {
                    if (view.ActiveViewport != null)
                    {
                        // Inserting at 0 rather than adding keeps the active view first whatever
                        // its place in the document's view list.
                        if (view.Equals(activeView))
                            viewList.Insert(0, view);
                        else
                            viewList.Add(view);
                    }
                }
                go.SetCommandPrompt(Localization.LocalizeString("Select objects to draw", g_assembly, 758));
                // PolysrfFilter lets polysurfaces through alongside single surfaces. Annotations,
                // text dots and block instances are accepted as well as plain geometry.
                go.GeometryFilter =
                    ObjectType.Point | ObjectType.PointSet | ObjectType.Curve | ObjectType.Surface |
                    ObjectType.Mesh | ObjectType.Annotation | ObjectType.InstanceReference |
                    ObjectType.TextDot | ObjectType.SubD | ObjectType.PolysrfFilter;
                // With GroupSelect on, picking one member of a group selects the whole group.
                go.GroupSelect = true;
                // The arguments 1 and 0 mean at least one object and no upper limit.
                go.GetMultiple(1, 0);
                if (go.CommandResult() != Result.Success)
                    return go.CommandResult();
                //get objects
                var objrefs = go.Objects();
                // This guards the rest of the method, which assumes at least one ObjRef.
                if (objrefs.Length < 1)
                {
                    RhinoApp.WriteLine(Localization.LocalizeString("No valid geometry was selected. Nothing done", 1902));
                    return Result.Failure;
                }

                // The projection of the active view is captured here. It is replaced at the
                // view-selection step only if the user picks a different view.
                bool ParallelProjection = activeView.ActiveViewport.IsParallelProjection;
                // GetNearRect gives four corners, and they are added in the order 0, 1, 3, 2, then
                // 0 again to close the loop. Later code reads near_rect[0], [1], [2] and [3] into
                // the slots named 00, 10, 11 and 01. So polyline index 2 is corner 11 and index 3
                // is corner 01.
                Point3d[] near_corners = activeView.ActiveViewport.GetNearRect();
                // near_rect stays null when GetNearRect does not return exactly four corners.
                Polyline near_rect = null;
                if (4 == near_corners.Length)
                {
                    near_rect = new Polyline();
                    near_rect.Add(near_corners[0]);
                    near_rect.Add(near_corners[1]);
                    near_rect.Add(near_corners[3]);
                    near_rect.Add(near_corners[2]);
                    near_rect.Add(near_corners[0]);
                }

                // The model starts from the options stored in the command Settings and also
                // receives the ordered view list that ViewIndex refers to.
                Make2DProperties model = Make2DProperties.FromSettings(Settings, viewList.ToArray());

                // Hidden and locked clipping planes are included, so their presence still counts
                // for the dialog flag and they still reach the helper.
                ObjectEnumeratorSettings enumSettings = new ObjectEnumeratorSettings();
                enumSettings.ActiveObjects = true;
                enumSettings.HiddenObjects = true;
                enumSettings.LockedObjects = true;
                ClippingPlaneObject[] clipObjs =
                    doc.Objects.GetObjectsByType<ClippingPlaneObject>(enumSettings).ToArray();
                // Whether clipping intersection surfaces are shown is taken from the active view's
                // display mode, not from the view chosen later.
                bool show_clip_intersection_surfaces = activeView.DisplayPipeline.DisplayPipelineAttributes.ShowClipIntersectionSurfaces;
                // A layout (page) view passes Guid.Empty in place of its viewport id.
                Guid viewportId = activeView is RhinoPageView ? Guid.Empty : activeView.ActiveViewportID;
                // The helper is built before the options are edited. The final model, projection
                // flag and rectangle reach it later through UpdateProperties.
                Make2DHelper helper = new Make2DHelper(doc, objrefs, clipObjs, model, near_rect, ParallelProjection,
                    show_clip_intersection_surfaces, viewportId);
                // This flag is only handed to the dialog panel. Scripted runs always offer the
                // clipping-plane option.
                bool bHasClippingPlanes = clipObjs.Length > 0;

                // Both paths edit the model in place. Any result other than Success, such as a
                // cancelled dialog or prompt, ends the command before anything is computed or
                // drawn.
                Result rc = mode == RunMode.Scripted ? RunScript(ref model) : RunInteractive(ref model, bHasClippingPlanes);
                if (rc != Result.Success)
                    return rc;

                // ViewIndex is the position in viewList chosen in the options. A view without a
                // viewport falls back to the active view.
                RhinoView viewSelected = viewList[model.ViewIndex];
                if (viewSelected?.ActiveViewport == null)
                    viewSelected = activeView;
                // Projection and rectangle are recomputed only for a different view, reusing the
                // near_rect instance by clearing it. The corner order is the same 0, 1, 3, 2, 0 as
                // above.
                if (!viewSelected.Equals(activeView))
                {
                    ParallelProjection = viewSelected.ActiveViewport.IsParallelProjection;
                    near_corners = viewSelected.ActiveViewport.GetNearRect();
                    if (4 == near_corners.Length)
                    {
                        if (null != near_rect)
                            near_rect.Clear();
                        else
                            near_rect = new Polyline();
                        near_rect.Add(near_corners[0]);
                        near_rect.Add(near_corners[1]);
                        near_rect.Add(near_corners[3]);
                        near_rect.Add(near_corners[2]);
                        near_rect.Add(near_corners[0]);
                    }
                }

                var viewportType = viewSelected.ActiveViewport.ViewportType;
                // Without registration, the current rectangle is only remembered in a slot chosen
                // by view direction, so that a later registered run can align with it.
                // IsParallelTo != 0 accepts both senses, so a bottom view shares the Top slot.
                // Parallel views along no world axis store nothing here, and every perspective
                // view writes the PersRect slot whatever PersIndex holds.
                if (!model.RegisterWithPrevious)
                {
                    if (ParallelProjection)
                    {
                        Vector3d camera_z = viewSelected.ActiveViewport.CameraZ;
                        if (camera_z.IsParallelTo(Vector3d.ZAxis) != 0)
                        {
                            model.TopRect00 = near_rect[0];
                            model.TopRect10 = near_rect[1];
                            model.TopRect11 = near_rect[2];
                            model.TopRect01 = near_rect[3];
                        }
                        else
                        {
                            camera_z = viewSelected.ActiveViewport.CameraZ;
                            if (camera_z.IsParallelTo(Vector3d.YAxis) != 0)
                            {
                                model.FrontRect00 = near_rect[0];
                                model.FrontRect10 = near_rect[1];
                                model.FrontRect11 = near_rect[2];
                                model.FrontRect01 = near_rect[3];
                            }
                            else
                            {
                                camera_z = viewSelected.ActiveViewport.CameraZ;
                                if (camera_z.IsParallelTo(Vector3d.XAxis) != 0)
                                {
                                    model.SideRect00 = near_rect[0];
                                    model.SideRect10 = near_rect[1];
                                    model.SideRect11 = near_rect[2];
                                    model.SideRect01 = near_rect[3];
                                }
                            }
                        }
                    }
                    else
                    {
                        model.PersRect00 = near_rect[0];
                        model.PersRect10 = near_rect[1];
                        model.PersRect11 = near_rect[2];
                        model.PersRect01 = near_rect[3];
                    }
                }
                else
                {
                    // With registration, a named view whose name equals the selected viewport's
                    // name is tried first. If its near-plane rectangle has edges parallel to the
                    // current one, that stored rectangle replaces near_rect, so the output is
                    // placed as it was for the named view.
                    int nv = EqualsNamedView(doc, viewSelected);
                    bool bRegistered = false;
                    if (-1 != nv)
                    {
                        // GetNearPlaneCorners returns corners in the same layout as GetNearRect,
                        // which is why the same 0, 1, 3, 2, 0 walk is used.
                        Point3d[] nearCorners = doc.NamedViews[nv].Viewport.GetNearPlaneCorners();
                        Polyline pline = new Polyline();
                        pline.Add(nearCorners[0]);
                        pline.Add(nearCorners[1]);
                        pline.Add(nearCorners[3]);
                        pline.Add(nearCorners[2]);
                        pline.Add(nearCorners[0]);
                        // ParallelPolylines checks edge directions only, not position or size. A
                        // named view that was later panned or zoomed still matches, and its stored
                        // rectangle wins over the current one.
                        if (ParallelPolylines(pline, near_rect))
                        {
                            bRegistered = true;
                            near_rect = pline;
                        }
                    }
                    // With no usable named view, the stored slot for the view direction is tried.
                    // Each branch follows one rule: if the stored rectangle's edges are parallel
                    // to the current ones, reuse the stored rectangle; otherwise overwrite the
                    // slot with the current corners so the next run can register to them.
                    if (false == bRegistered)
                    {
                        Polyline rect_pline = new Polyline();
                        if (ParallelProjection)
                        {
                            Vector3d camera_z = viewSelected.ActiveViewport.CameraZ;
                            // Here, too, IsParallelTo != 0 lets opposite directions share a slot,
                            // so Top and Bottom both use the TopRect slot.
                            if (camera_z.IsParallelTo(Vector3d.ZAxis) != 0)
                            {
                                rect_pline.Add(model.TopRect00);
                                rect_pline.Add(model.TopRect10);
                                rect_pline.Add(model.TopRect11);
                                rect_pline.Add(model.TopRect01);
                                rect_pline.Add(model.TopRect00);
                                if (ParallelPolylines(rect_pline, near_rect))
                                    near_rect = rect_pline;
                                else
                                {
                                    model.TopRect00 = near_rect[0];
                                    model.TopRect10 = near_rect[1];
                                    model.TopRect11 = near_rect[2];
                                    model.TopRect01 = near_rect[3];
                                }
                            }
                            else
                            {
                                camera_z = viewSelected.ActiveViewport.CameraZ;
                                if (camera_z.IsParallelTo(Vector3d.YAxis) != 0)
                                {
                                    rect_pline.Add(model.FrontRect00);
                                    rect_pline.Add(model.FrontRect10);
                                    rect_pline.Add(model.FrontRect11);
                                    rect_pline.Add(model.FrontRect01);
                                    rect_pline.Add(model.FrontRect00);
                                    if (ParallelPolylines(rect_pline, near_rect))
                                        near_rect = rect_pline;
                                    else
                                    {
                                        model.FrontRect00 = near_rect[0];
                                        model.FrontRect10 = near_rect[1];
                                        model.FrontRect11 = near_rect[2];
                                        model.FrontRect01 = near_rect[3];
                                    }
                                }
                                else
                                {
                                    camera_z = viewSelected.ActiveViewport.CameraZ;
                                    if (camera_z.IsParallelTo(Vector3d.XAxis) != 0)
                                    {
                                        rect_pline.Add(model.SideRect00);
                                        rect_pline.Add(model.SideRect10);
                                        rect_pline.Add(model.SideRect11);
                                        rect_pline.Add(model.SideRect01);
                                        rect_pline.Add(model.SideRect00);
                                        if (ParallelPolylines(rect_pline, near_rect))
                                            near_rect = rect_pline;
                                        else
                                        {
                                            model.SideRect00 = near_rect[0];
                                            model.SideRect10 = near_rect[1];
                                            model.SideRect11 = near_rect[2];
                                            model.SideRect01 = near_rect[3];
                                        }
                                    }
                                    else
                                    {
                                        camera_z = viewSelected.ActiveViewport.CameraZ;
                                        // Unlike the unregistered branch, this chain also has
                                        // slots for four diagonal directions. The vectors need not
                                        // be unitized because IsParallelTo compares directions
                                        // only.
                                        if (camera_z.IsParallelTo(new Vector3d(-1.0, -1.0, -1.0)) != 0)
                                        {
                                            rect_pline.Add(model.NE00);
                                            rect_pline.Add(model.NE10);
                                            rect_pline.Add(model.NE11);
                                            rect_pline.Add(model.NE01);
                                            rect_pline.Add(model.NE00);
                                            if (ParallelPolylines(rect_pline, near_rect))
                                                near_rect = rect_pline;
                                            else
                                            {
                                                model.NE00 = near_rect[0];
                                                model.NE10 = near_rect[1];
                                                model.NE11 = near_rect[2];
                                                model.NE01 = near_rect[3];
                                            }
                                        }
                                        else
                                        {
                                            camera_z = viewSelected.ActiveViewport.CameraZ;
                                            if (camera_z.IsParallelTo(new Vector3d(1.0, -1.0, -1.0)) != 0)
                                            {
                                                rect_pline.Add(model.NW00);
                                                rect_pline.Add(model.NW10);
                                                rect_pline.Add(model.NW11);
                                                rect_pline.Add(model.NW01);
                                                rect_pline.Add(model.NW00);
                                                if (ParallelPolylines(rect_pline, near_rect))
                                                    near_rect = rect_pline;
                                                else
                                                {
                                                    model.NW00 = near_rect[0];
                                                    model.NW10 = near_rect[1];
                                                    model.NW11 = near_rect[2];
                                                    model.NW01 = near_rect[3];
                                                }
                                            }
                                            else
                                            {
                                                camera_z = viewSelected.ActiveViewport.CameraZ;
                                                if (camera_z.IsParallelTo(new Vector3d(-1.0, 1.0, -1.0)) != 0)
                                                {
                                                    rect_pline.Add(model.SE00);
                                                    rect_pline.Add(model.SE10);
                                                    rect_pline.Add(model.SE11);
                                                    rect_pline.Add(model.SE01);
                                                    rect_pline.Add(model.SE00);
                                                    if (ParallelPolylines(rect_pline, near_rect))
                                                        near_rect = rect_pline;
                                                    else
                                                    {
                                                        model.SE00 = near_rect[0];
                                                        model.SE10 = near_rect[1];
                                                        model.SE11 = near_rect[2];
                                                        model.SE01 = near_rect[3];
                                                    }
                                                }
                                                else
                                                {
                                                    camera_z = viewSelected.ActiveViewport.CameraZ;
                                                    if (camera_z.IsParallelTo(new Vector3d(1.0, 1.0, -1.0)) != 0)
                                                    {
                                                        rect_pline.Add(model.SW00);
                                                        rect_pline.Add(model.SW10);
                                                        rect_pline.Add(model.SW11);
                                                        rect_pline.Add(model.SW01);
                                                        rect_pline.Add(model.SW00);
                                                        if (ParallelPolylines(rect_pline, near_rect))
                                                            near_rect = rect_pline;
                                                        else
                                                        {
                                                            model.SW00 = near_rect[0];
                                                            model.SW10 = near_rect[1];
                                                            model.SW11 = near_rect[2];
                                                            model.SW01 = near_rect[3];
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Any other parallel direction falls into the single
                                                        // OddRect slot, so two different off-axis views
                                                        // overwrite each other's rectangle.
                                                        rect_pline.Add(model.OddRect00);
                                                        rect_pline.Add(model.OddRect10);
                                                        rect_pline.Add(model.OddRect11);
                                                        rect_pline.Add(model.OddRect01);
                                                        rect_pline.Add(model.OddRect00);
                                                        if (ParallelPolylines(rect_pline, near_rect))
                                                            near_rect = rect_pline;
                                                        else
                                                        {
                                                            model.OddRect00 = near_rect[0];
                                                            model.OddRect10 = near_rect[1];
                                                            model.OddRect11 = near_rect[2];
                                                            model.OddRect01 = near_rect[3];
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Perspective views have two slots. If neither matches, PersIndex
                            // picks which slot to overwrite and then flips, so the slots
                            // alternate. For example, with PersIndex 0 an unmatched view is
                            // written to PersRect and PersIndex becomes 1. The next unmatched view
                            // then goes to Pers2Rect and PersIndex returns to 0.
                            rect_pline.Clear();
                            rect_pline.Add(model.PersRect00);
                            rect_pline.Add(model.PersRect10);
                            rect_pline.Add(model.PersRect11);
                            rect_pline.Add(model.PersRect01);
                            rect_pline.Add(model.PersRect00);
                            if (ParallelPolylines(rect_pline, near_rect))
                                near_rect = rect_pline;
                            else
                            {
                                rect_pline.Clear();
                                rect_pline.Add(model.Pers2Rect00);
                                rect_pline.Add(model.Pers2Rect10);
                                rect_pline.Add(model.Pers2Rect11);
                                rect_pline.Add(model.Pers2Rect01);
                                rect_pline.Add(model.Pers2Rect00);
                                //if current view's frustum is parallel to the second perspective frustum then select the second perspective frustum
                                if (ParallelPolylines(rect_pline, near_rect))
                                {
                                    near_rect = rect_pline;
                                }
                                else if (0 == model.PersIndex)
                                {
                                    model.PersRect00 = near_rect[0];
                                    model.PersRect10 = near_rect[1];
                                    model.PersRect11 = near_rect[2];
                                    model.PersRect01 = near_rect[3];
                                    model.PersIndex = 1;
                                }
                                else
                                {
                                    model.Pers2Rect00 = near_rect[0];
                                    model.Pers2Rect10 = near_rect[1];
                                    model.Pers2Rect11 = near_rect[2];
                                    model.Pers2Rect01 = near_rect[3];
                                    model.PersIndex = 0;
                                }
                            }
                        }
                    }
                }

                // An empty layer name is replaced by the localized default before the helper sees
                // the model.
                if (model.LayerName.Length < 1)
                    model.LayerName = Localization.LocalizeString("Make2D", g_assembly, 1323);

                // At this point near_rect may be a stored rectangle rather than the view's own.
                // That is how registration moves the output to where an earlier run placed it.
                helper.UpdateProperties(model, ParallelProjection, near_rect);

                // stopwatch for timing make2d creation
                Stopwatch sw = Stopwatch.StartNew();
                // The box uses the fast, non-exact bounding box of each object and frames the plan
                // and perspective views built below.
                BoundingBox bbox = RoughBoundingBox(objrefs);
                // For the CPlane layout, the rectangle is flattened onto the construction plane
                // and a plan view of that plane is computed. The drawing is then centred on the
                // plane, with its origin moved to the point of the plane closest to the
                // selection's centre.
                if (model.LayoutStyle == LayoutStyle.CPlane)
                {
                    Plane plane = viewSelected.ActiveViewport.ConstructionPlane();
                    near_rect.Transform(Transform.PlanarProjection(plane));
                    ViewportInfo ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, plane, bbox);
                    string report;
                    if (helper.ComputeHld(ortho_vp, Localization.LocalizeString("CPlane projection... ", g_assembly, 760), out report))
                    {
                        plane.Origin = plane.ClosestPoint(bbox.Center);
                        helper.Draw2D(new Point2d(0.0, 0.0), plane, JustificationStyle.Centered, 1.0, false);
                    }
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }
                }
                else if (model.LayoutStyle == LayoutStyle.View)
                {
                    // The View layout works on a copy of the chosen viewport, so refitting its
                    // camera and frustum does not move the view on screen.
                    ViewportInfo vpi = new ViewportInfo(viewSelected.ActiveViewport);

                    // For parallel views the copy is refitted around the selection. The box
                    // corners go through the camera-to-world transform, and that box's diagonal
                    // sizes a frustum 10% wider in X and Y than the box. Near and far are set at
                    // 0.45 and 1.65 times the depth. For example, a diagonal of (10, 4, 6) gives
                    // left/right ±5.5, bottom/top ±2.2, near 2.7 and far 9.9, with the camera 6
                    // units from the box centre along CameraZ.
                    if(vpi.IsParallelProjection)
                    {
                        Transform worldXform = vpi.GetXform(CoordinateSystem.Camera, CoordinateSystem.World);
                        Point3d[] bboxpts = bbox.GetCorners();
                        Point3d bboxcenter = bbox.Center;
                        var bbx = new BoundingBox(bboxpts, worldXform);
                        double borderFactor = 0.01;
                        // A flat selection has almost no volume, which would leave no depth
                        // between near and far, so the box is grown by 1% of its diagonal. For
                        // example, a diagonal of (80, 60, 0) has length 100. Inflating by 1 gives
                        // (82, 62, 2), so near becomes 0.9 and far 3.3.
                        if(bbx.Volume < doc.ModelAbsoluteTolerance)
                        {
                            bbx.Inflate(borderFactor * bbx.Diagonal.Length);
                        }
                        Vector3d diag = bbx.Diagonal;
                        vpi.SetCameraLocation(bboxcenter + diag.Z * vpi.CameraZ);
                        vpi.SetFrustum(-1.1 * diag.X / 2.0, 1.1 * diag.X / 2.0, -1.1 * diag.Y / 2.0, 1.1 * diag.Y / 2.0, 0.9 * diag.Z / 2.0, 1.1 * diag.Z * 3.0/2.0);
                    }
                    
                    string report;
                    // The View layout draws left-justified at the WorldXY origin rather than on a
                    // construction plane.
                    if (helper.ComputeHld(vpi, Localization.LocalizeString("View projection ", g_assembly, 761), out report))
                    {
                        helper.Draw2D(new Point2d(0.0, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, true);
                    }
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }
                }
                else if (model.LayoutStyle == LayoutStyle.Us4View)
                {
                    // The third-angle layout puts the front view at the origin, the right view to
                    // its right, the top view above it and a perspective view at the upper right.
                    // The planes XZ, YZ and XY give the front, right and top directions.
                    Plane planeXZ = new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis);
                    Plane planeXY = Plane.WorldXY;
                    Plane planeYZ = Plane.WorldYZ;
                    // Annotation bounds are computed once for the axis views and set on the helper
                    // before any of the four views is drawn.
                    BoundingBox annotation_bounds = helper.AnnotationBoxWorldAxisViews();
                    helper.SetWorldAnnotationBoundingBox(annotation_bounds);

                    //Front view
                    ViewportInfo ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeXZ, bbox);
                    string report;
                    // ClipViewportId supplies the id of a model viewport that looks exactly along
                    // this plan view's direction. Guid.Empty means none was found.
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Front view ", g_assembly, 762), out report))
                        helper.Draw2D(new Point2d(0.0, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }
                    //Right view
                    Vector3d WorldOffset = helper.Make2DBoundingBox().Diagonal;
                    double quarter = WorldOffset.Length / 5.0;
                    WorldOffset.Z = 0.0;
                    WorldOffset.X += quarter;
                    WorldOffset.Y += quarter;

                    ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeYZ, bbox);
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Right view ", g_assembly, 763), out report))
                        helper.Draw2D(new Point2d(WorldOffset.X, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }

                    //Top view
                    Vector3d WorldOffset2 = helper.Make2DBoundingBox().Diagonal;
                    WorldOffset2.Z = 0.0;

                    ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeXY, bbox);
                    // The top view is placed at WorldOffset.Y, the offset derived after the front
                    // view.
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Top view ", g_assembly, 764), out report))
                        helper.Draw2D(new Point2d(0.0, WorldOffset.Y), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }

                    //!!! Perspective view !!!
                    Vector3d WorldOffset3 = helper.Make2DBoundingBox().Diagonal;
                    WorldOffset3.Z = 0.0;

                    //look for a perspective view to clone
                    RhinoViewport vp = GetPerspectiveViewport(doc, viewSelected, Localization.LocalizeString("Perspective", 1818));
                    if(vp != null)
                    {
                        ViewportInfo vpi = new ViewportInfo(vp);
                        if (helper.ComputeHld(vpi, Localization.LocalizeString("Perspective view ", g_assembly, 765), out report))
                        {
                            helper.Draw2D(new Point2d(WorldOffset.X, WorldOffset.Y), Plane.WorldXY,
                                JustificationStyle.LeftJustified, 1.0, false);
                        }
                        else
                        {
                            RhinoApp.WriteLine(report);
                            return Result.Cancel;
                        }
                    }
                    else
                    {
                        ViewportInfo vpi = Make2DHelper.GetPerspectiveView(bbox);
                        if (helper.ComputeHld(vpi, Localization.LocalizeString("Perspective view ", g_assembly, 766), out report))
                        {
                            helper.Draw2D(new Point2d(WorldOffset.X, WorldOffset.Y), Plane.WorldXY,
                                JustificationStyle.LeftJustified, 1.0, false);
                        }
                        else
                        {
                            RhinoApp.WriteLine(report);
                            return Result.Cancel;
                        }
                    }

                }
                else if (model.LayoutStyle == LayoutStyle.Eu4View)
                {
                    // The first-angle layout puts the top view at the origin, the perspective to
                    // its right, the front view above the top view and the left view above the
                    // perspective. Rotating the YZ plane by pi about its own Y axis, which is
                    // world Z, flips its normal from +X to −X, so the side view is seen from the
                    // left.
                    Plane planeXZ = new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis);
                    Plane planeXY = Plane.WorldXY;
                    Plane planeYZ = Plane.WorldYZ;
                    planeYZ.Rotate(Math.PI, planeYZ.YAxis);
                    BoundingBox annotation_bounds = helper.AnnotationBoxWorldAxisViews();
                    helper.SetWorldAnnotationBoundingBox(annotation_bounds);
                    //!!!!! Top view !!!!!!
                    ViewportInfo ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeXY, bbox);
                    string report;
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Top view ", g_assembly, 768), out report))
                        helper.Draw2D(new Point2d(0.0, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }
                    //figure world offset
                    Vector3d WorldOffset = helper.Make2DBoundingBox().Diagonal;
                    double Quarter = WorldOffset.Length / 5.0;
                    WorldOffset.Z = 0.0;
                    WorldOffset.X += Quarter;
                    WorldOffset.Y += Quarter;

                    //!!! Perspective view !!!
                    // Note that no clipping planes will be computed for perspective view

                    //look for a perspective view to clone
                    RhinoViewport vp = GetPerspectiveViewport(doc, viewSelected, Localization.LocalizeString("Perspective", 1856));
                    if (vp != null)
                    {
                        ViewportInfo vpi = new ViewportInfo(vp);
                        if (helper.ComputeHld(vpi, Localization.LocalizeString("Perspective view ", g_assembly, 770), out report))
                        {
                            //remember degenerated extents after this op are gone!
                            helper.Draw2D(new Point2d(WorldOffset.X, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                            // After the perspective is drawn, the output bounds cover both the top
                            // and perspective drawings. If that taller extent plus the gap exceeds
                            // the current offset, WorldOffset.Y is raised so the upper row clears
                            // both. For example, a top view giving Y 40 next to a perspective
                            // giving Y 55 moves the front and left views up to y = 55.
                            Vector3d Offs3 = helper.Make2DBoundingBox().Diagonal;
                            Offs3.Z = 0.0;
                            Offs3.X += Quarter;
                            Offs3.Y += Quarter;
                            if (Offs3.Y > WorldOffset.Y)
                                WorldOffset.Y = Offs3.Y;
                        }
                        else
                        {
                            RhinoApp.WriteLine(report);
                            return Result.Cancel;
                        }
                    }
                    else
                    {
                        ViewportInfo vpi = Make2DHelper.GetPerspectiveView(bbox);
                        if (helper.ComputeHld(vpi, Localization.LocalizeString("Perspective view ", g_assembly, 771), out report))
                        {
                            //remember degenerated extents after this op are gone!
                            helper.Draw2D(new Point2d(WorldOffset.X, 0.0), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                            Vector3d Offs3 = helper.Make2DBoundingBox().Diagonal;
                            Offs3.Z = 0.0;
                            Offs3.X += Quarter;
                            Offs3.Y += Quarter;
                            if (Offs3.Y > WorldOffset.Y)
                                WorldOffset.Y = Offs3.Y;
                        }
                        else
                        {
                            RhinoApp.WriteLine(report);
                            return Result.Cancel;
                        }
                    }


                    //!!!! Front view !!!!!!

                    ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeXZ, bbox);
                    // The front view goes directly above the top view, and the left view goes at
                    // (WorldOffset.X, WorldOffset.Y) above the perspective.
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Front view ", g_assembly, 769), out report))
                        helper.Draw2D(new Point2d(0.0, WorldOffset.Y), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }

                    //!!!! Left view !!!!!!
                    ortho_vp = Make2DHelper.GetPlanView(viewSelected.ActiveViewport, planeYZ, bbox);
                    if (helper.ComputeHld(ortho_vp, ClipViewportId(doc, viewSelected, ortho_vp.CameraDirection), Localization.LocalizeString("Left view", 1819), out report))
                        helper.Draw2D(new Point2d(WorldOffset.X, WorldOffset.Y), Plane.WorldXY, JustificationStyle.LeftJustified, 1.0, false);
                    else
                    {
                        RhinoApp.WriteLine(report);
                        return Result.Cancel;
                    }
                }

                // Saving happens only after every view succeeded, because each failure returns
                // earlier. The slot rectangles updated in this run persist only when the drawing
                // completes.
                model.SaveToSettings(Settings);

                // Objects the user had selected before running the command are deselected once the
                // drawing exists.
                if (go.ObjectsWerePreselected)
                {
                    foreach (ObjRef objref in objrefs)
                        objref?.Object().Select(false);
                }

                doc.Views.Redraw();

                // rough timing measurement
                sw.Stop();
                // The elapsed time is printed in seconds with two decimals. For example, 1534 ms
                // is shown as 1.53.
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Time to Make2D was {0:0.00} seconds", g_assembly, 805), sw.Elapsed.TotalMilliseconds / 1000.0));
            }
            return Result.Success;
        }

        /// <summary>
        /// The dialog is bound to the model through DataContext, so edits in Make2DPanel land in
        /// the same object RunCommand keeps using. Result starts as Nothing, and any value other
        /// than Success returned from ShowModal stops RunCommand before drawing.
        /// </summary>
        private static Result RunInteractive(ref Make2DProperties model, bool isClippingPlanes)
        {
            CommandDialog win = new CommandDialog();

            win.Title = Localization.LocalizeString("2-D Drawing", g_assembly, 2686);
            win.DataContext = model;
            win.Content = new Make2DPanel(isClippingPlanes);

            win.Result = Result.Nothing;

            win.ShowHelpButton = true;
            win.HelpButtonClick += WinOnHelpButtonClick;

            return win.ShowModal(RhinoEtoApp.MainWindow);
        }

        // test that 2 polylines have parallel sides
        // points are pasted in via integer index
        private static bool ParallelPolylines(Polyline register_pline, Polyline rect_pline)
        {
            for (int i = 1; i < register_pline.Count && i < rect_pline.Count; i++)
            {
                Vector3d reg_vec = register_pline[i] - register_pline[i - 1];
                Vector3d rect_vec = rect_pline[i] - rect_pline[i - 1];
                if (0 == reg_vec.IsParallelTo(rect_vec))
                    return false;
            }
            return true;
        }
        /// <summary>
        /// The help button opens the Make2D help page.
        /// </summary>
        private static void WinOnHelpButtonClick(object sender, EventArgs eventArgs)
        {
            RhinoHelp.Show("commands/make2d.htm");
        }

        /// <summary>
        /// The options are re-added on every pass, so each prompt shows the model's current values.
        /// Enter accepts the options and returns Success, and a cancelled prompt ends the loop with
        /// the non-Success result from CommandResult. Casting a list index straight to LayoutStyle
        /// or OutputProperties ties each enum's numeric values to the order of these arrays, so the
        /// two must be kept in the same order.
        /// </summary>
        private static Result RunScript(ref Make2DProperties model)
        {
            Result rc = Result.Success;

            LayoutStyle layoutStyle = model.LayoutStyle;
            var otLayoutStyle = new[] {
                Localization.LocalizeCommandOptionValue("View", g_assembly, 108),
                Localization.LocalizeCommandOptionValue("CPlane", g_assembly, 536),
                Localization.LocalizeCommandOptionValue("ThirdAngleProjection", g_assembly, 537),
                Localization.LocalizeCommandOptionValue("FirstAngleProjection", g_assembly, 538)
            };
            OutputProperties outputProps = model.OutputProperties;
            var otOutputProperties = new[] {
                Localization.LocalizeCommandOptionValue("FromInputObjects", g_assembly, 794),
                Localization.LocalizeCommandOptionValue("ByOutputLayers", g_assembly, 2612),
                Localization.LocalizeCommandOptionValue("MaintainSourceLayers", g_assembly, 2613)
            };

            GetOption go = new GetOption();
            go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", g_assembly, 773));
            go.AcceptNothing(true);
            while (rc == Result.Success)
            {
                // refresh the command options
                go.ClearCommandOptions();
                // The option indices returned here are matched against go.Option().Index below.
                // They are only valid for this pass because ClearCommandOptions runs each time.
                int styleOption = go.AddOptionList(Localization.LocalizeCommandOptionName("Layout", 787), otLayoutStyle, (int)layoutStyle);
                int propOption = go.AddOptionList(Localization.LocalizeCommandOptionName("Properties", 808), otOutputProperties, (int)outputProps);
                // Each OptionToggle is rebuilt from the model, and its CurrentValue is copied back
                // only when that option was the one clicked.
                OptionToggle hiddenVal = new OptionToggle(model.CreateHidden, Localization.LocalizeCommandOptionValue("No", 797), Localization.LocalizeCommandOptionValue("Yes", 798));
                int hiddenOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("CreateHiddenLines", 784), ref hiddenVal);
                OptionToggle tangentVal = new OptionToggle(model.ShowTangents, Localization.LocalizeCommandOptionValue("No", 795), Localization.LocalizeCommandOptionValue("Yes", 796));
                int tangentOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowTangents", 783), ref tangentVal);
                OptionToggle silhouetteVal = new OptionToggle(model.CreateSceneSilhouette, Localization.LocalizeCommandOptionValue("No", 828), Localization.LocalizeCommandOptionValue("Yes", 829));
                int silhouetteOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("CreateSceneSilhouette", 825), ref silhouetteVal);
                OptionToggle clipPlaneVal = new OptionToggle(model.CreateClippingPlaneIntersections, Localization.LocalizeCommandOptionValue("No", 830), Localization.LocalizeCommandOptionValue("Yes", 831));
                int clipPlaneOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("CreateClippingPlaneIntersections", 809), ref clipPlaneVal);
                OptionToggle showBoxVal = new OptionToggle(model.ShowViewRectangle, Localization.LocalizeCommandOptionValue("No", 799), Localization.LocalizeCommandOptionValue("Yes", 800));
                int showBoxOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowViewRectangle", 785), ref showBoxVal);
                OptionToggle groupVal = new OptionToggle(model.CreateGroup, Localization.LocalizeCommandOptionValue("No", 400), Localization.LocalizeCommandOptionValue("Yes", 401));
                int groupOption = go.AddOptionToggle(Localization.LocalizeCommandOptionName("GroupOutput", 396), ref groupVal);
                int layerOption = go.AddOption(Localization.LocalizeCommandOptionName("LayerName", 827), model.LayerName);

                // let the user change the options
                GetResult gr = go.Get();
                // Enter (Nothing) accepts the options: it ends the loop below as a success.
                rc = gr == GetResult.Nothing ? Result.Success : go.CommandResult();
                if (rc != Result.Success)
                    continue;
                // Only one option changes per prompt, after which the loop shows the refreshed
                // prompt again.
                if (gr == GetResult.Option && go.Option() != null)
                {
                    if (styleOption == go.Option().Index)
                    {
                        model.LayoutStyle = (LayoutStyle)go.Option().CurrentListOptionIndex;
                        layoutStyle = model.LayoutStyle;
                    }
                    else if (propOption == go.Option().Index)
                    {
                        model.OutputProperties = (OutputProperties)go.Option().CurrentListOptionIndex;
                        outputProps = model.OutputProperties;
                    }
                    else if (tangentOption == go.Option().Index)
                    {
                        model.ShowTangents = tangentVal.CurrentValue;
                    }
                    else if (hiddenOption == go.Option().Index)
                    {
                        model.CreateHidden = hiddenVal.CurrentValue;
                    }
                    else if (showBoxOption == go.Option().Index)
                    {
                        model.ShowViewRectangle = showBoxVal.CurrentValue;
                    }
                    else if (silhouetteOption == go.Option().Index)
                    {
                        model.CreateSceneSilhouette = silhouetteVal.CurrentValue;
                    }
                    else if (clipPlaneOption == go.Option().Index)
                    {
                        model.CreateClippingPlaneIntersections = clipPlaneVal.CurrentValue;
                    }
                    else if (groupOption == go.Option().Index)
                    {
                        model.CreateGroup = groupVal.CurrentValue;
                    }
                    else if (layerOption == go.Option().Index)
                    {
                        // A cancelled or blank layer prompt leaves the existing layer name
                        // unchanged.
                        string name = GetLayerName(Localization.LocalizeString("Layer", g_assembly, 824), model.LayerName);
                        if (!string.IsNullOrWhiteSpace(name))
                            model.LayerName = name;
                    }
                }
                else if (gr == GetResult.Cancel || gr == GetResult.Nothing)
                {
                    break;
                }
            }

            return rc;
        }

        /// <summary>
        /// The loop returns the position in doc.NamedViews of the first named view whose name
        /// equals the viewport's name, or -1 if there is none. RunCommand uses that position to
        /// index doc.NamedViews.
        /// </summary>
        private static int EqualsNamedView(RhinoDoc doc, RhinoView view)
        {
            int v_cnt = -1;
            foreach (ViewInfo nv in doc.NamedViews)
            {
                v_cnt++;
                if (null != view.ActiveViewport && nv.Name == view.ActiveViewport.Name)
                    return v_cnt;
            }
            return -1;
        }

        /// <summary>
        /// The prompt repeats until the user enters a valid, non-blank name. Enter keeps oldName
        /// and any other non-Success result returns null. The input is trimmed before checking, so
        /// "  Drawing " becomes "Drawing", and a blank or invalid name re-prompts with a message.
        /// </summary>
        static string GetLayerName(string prompt, string oldName)
        {
            string name;
            while (true)
            {
                name = oldName;
                Result rc = RhinoGet.GetString(prompt, true, ref name);
                if (rc == Result.Nothing)
                    return oldName;
                if (rc != Result.Success)
                    return null;
                name = name.Trim();
                if (string.IsNullOrWhiteSpace(name))
                {
                    RhinoApp.SetCommandPrompt(Localization.LocalizeString("Layer name cannot be blank.", 781));
                    continue;
                }
                if (ModelComponent.IsValidComponentName(name))
                    break;
                RhinoApp.SetCommandPrompt(Localization.LocalizeString("Layer name is invalid", 782));
            }

            return name;
        }

        /// <summary>
        /// Objects whose geometry is null are skipped. If none remain, the box stays
        /// BoundingBox.Empty. Passing false asks for the quicker, possibly looser box.
        /// </summary>
        public static BoundingBox RoughBoundingBox(ObjRef[] objrefs)
        {
            BoundingBox overall_bbox = BoundingBox.Empty;
            foreach (ObjRef objref in objrefs)
            {
                GeometryBase geom = objref.Geometry();
                if (null == geom)
                    continue;
                overall_bbox.Union(geom.GetBoundingBox(false));
            }
            return overall_bbox;
        }

        /// <summary>
        /// The search order is: a viewport named exactly like name, returned at once; else every
        /// perspective viewport; else, only if there is no perspective viewport, parallel viewports
        /// looking the same way as one of four downward diagonals. One candidate is returned
        /// directly. Several give the active viewport if it is among them, otherwise the first.
        /// With none, an active parallel viewport off every world axis is returned, then a parallel
        /// viewport named "Parallel" (localized or literal), else null.
        /// </summary>
        public static RhinoViewport GetPerspectiveViewport(RhinoDoc doc,
                                       RhinoView activeView, string name)
        {
            List<RhinoViewport> perspectiveVPs = new List<RhinoViewport>();

            foreach (RhinoView aView in doc.Views)
            {
                RhinoViewport pVp = aView.ActiveViewport;
                if (null == pVp)
                    continue;
                // Match on name (could be user defined)
                if (pVp.Name == name)
                    return pVp;

                // Find matches on projection only
                if (pVp.IsParallelProjection != true)
                    perspectiveVPs.Add(aView.ActiveViewport);
            }
            if (perspectiveVPs.Count == 0)
                foreach (RhinoView aView in doc.Views)
                {
                    RhinoViewport pVp = aView.ActiveViewport;
                    if (null == pVp)
                        continue;
                    // Find matches on second persp frustum only
                    Vector3d dir = pVp.CameraDirection;
                    dir.Unitize();
                    Vector3d pers1 = new Vector3d(1.0, 1.0, -1.0);
                    pers1.Unitize();
                    Vector3d pers2 = new Vector3d(1.0, -1.0, -1.0);
                    pers2.Unitize();
                    Vector3d pers3 = new Vector3d(-1.0, 1.0, -1.0);
                    pers3.Unitize();
                    Vector3d pers4 = new Vector3d(-1.0, -1.0, -1.0);
                    pers4.Unitize();
                    if (1 == dir.IsParallelTo(pers1) ||
                        1 == dir.IsParallelTo(pers2) ||
                        1 == dir.IsParallelTo(pers3) ||
                        1 == dir.IsParallelTo(pers4))
                        perspectiveVPs.Add(pVp);
                }

            if (1 == perspectiveVPs.Count)
                return perspectiveVPs[0];
            // if there are more than 1, try to find match with active viewport
            if (1 < perspectiveVPs.Count)
            {
                foreach (RhinoViewport vp in perspectiveVPs)
                    if (vp == activeView.ActiveViewport)
                        return vp;
                return perspectiveVPs[0];
            }

            RhinoViewport activeViewport = (activeView != null) ? activeView.ActiveViewport : null;
            if(activeViewport != null && activeViewport.IsParallelProjection == true)
            {
                Vector3d camdir = activeViewport.CameraDirection;
                if (camdir.IsParallelTo(Vector3d.XAxis) == 0 && camdir.IsParallelTo(Vector3d.YAxis) == 0 && camdir.IsParallelTo(Vector3d.ZAxis) == 0)
                    return activeViewport;
            }

            //look for parallel name
            string pname = Localization.LocalizeString("Parallel", 1344);
            foreach (RhinoView aView in doc.Views)
            {
                RhinoViewport pVp = aView.ActiveViewport;
                if (null == pVp)
                    continue;
                if(pVp.IsParallelProjection == true)
                {
                    if (pVp.Name == pname || pVp.Name == "Parallel")
                        return pVp;
                }
            }

            return null;
        }
        /// <summary>
        /// Page views are skipped, and only parallel viewports looking the same way as
        /// cameraDirection count, since the opposite direction gives −1 and not 1. The selected
        /// view wins outright. Otherwise the first match in view order is kept, and Guid.Empty
        /// comes back when nothing matches.
        /// </summary>
        private static Guid ClipViewportId(RhinoDoc doc, RhinoView activeView, Vector3d cameraDirection)
        {
            Guid ortho_viewport_id = Guid.Empty;
            foreach (RhinoView aView in doc.Views)
            {
                if (aView is RhinoPageView)
                    continue;
                RhinoViewport pVp = aView.ActiveViewport;
                if (null == pVp)
                    continue;
                // Find matches on projection only
                if (null != pVp && pVp.IsParallelProjection == true)
                {
                    if (1.0 == pVp.CameraDirection.IsParallelTo(cameraDirection))
                    {
                        if (aView == activeView)
                            return pVp.Id;
                        if (Guid.Empty == ortho_viewport_id)
                            ortho_viewport_id = pVp.Id;
                    }
                }
            }
            return ortho_viewport_id;
        }
        /// <summary>
        /// Only parallel viewports looking along inDir in the same sense are collected. The match
        /// is then refitted around bbox with the same frustum sizing as the View layout, and null
        /// comes back when no viewport qualifies.
        /// </summary>
        public static ViewportInfo GetParallelViewport(RhinoDoc doc, 
                                       Vector3d inDir, string name, BoundingBox bbox)
        {
            // first collect all the parallel viewports with the same camera direction
            List<RhinoViewport> parallelVPs = new List<RhinoViewport>();
            RhinoViewport vp = null;
            foreach (RhinoView aView in doc.Views)
            {
                RhinoViewport pVp = aView.ActiveViewport;
                if (null == pVp)
                    continue;
                // Find matches on projection only
                if (null != pVp && pVp.IsParallelProjection == true)
                {
                    if (pVp.CameraDirection.IsParallelTo(inDir) == 1)
                    {
                        parallelVPs.Add(pVp);
                    }
                }
            }
            // if there is only one, then use it
            if (1 == parallelVPs.Count)
                vp = parallelVPs[0];
            // if there are more than 1, try to find match with viewport
            // name
            foreach (RhinoViewport tvp in parallelVPs)
            {
                if (tvp.Name == name)
                    vp = tvp;
            }

            if (null != vp)
            {
                ViewportInfo pinfo = new ViewportInfo(vp);
                Transform worldXform = pinfo.GetXform(CoordinateSystem.Camera, CoordinateSystem.World);
                Point3d[] bboxpts = bbox.GetCorners();
                Point3d bboxcenter = bbox.Center;
                var bbx = new BoundingBox(bboxpts, worldXform);
                double borderFactor = 0.01;
                // As in the View layout, a near-zero-volume box is grown by 1% of its diagonal so
                // near and far are not equal.
                if (bbx.Volume < doc.ModelAbsoluteTolerance)
                {
                    bbx.Inflate(borderFactor * bbx.Diagonal.Length);
                }
                Vector3d diag = bbx.Diagonal;
                pinfo.SetCameraLocation(bboxcenter + diag.Z * pinfo.CameraZ);
                pinfo.SetFrustum(-1.1 * diag.X / 2.0, 1.1 * diag.X / 2.0, -1.1 * diag.Y / 2.0, 1.1 * diag.Y / 2.0, 0.9 * diag.Z / 2.0, 1.1 * diag.Z * 3.0 / 2.0);
                return pinfo;
            }

            return null;
        }
    }

}
