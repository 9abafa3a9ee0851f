/*
 * Defines four Rhino plug-in pieces. A command intersects two coplanar planar objects and replaces
 * them with the result, as breps or, when the first pick is a hatch, as hatches. A hidden test
 * command inserts a picked point into a leader's vertex list. The transparent OneView command
 * stores its options in application-wide settings and, while enabled, hooks display pipeline
 * events. Those hooks snap each perspective viewport's construction plane to the nearest named or
 * world plane within a sticky angle and draw a label for it. A mouse callback re-raises
 * right-button moves and releases as a static event. OneView subscribes its handlers with
 * remove-then-add so repeated enabling never doubles them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Geometry.Intersect;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using System.Drawing;

namespace Commands.Commands
{
    /// <summary>
    /// Intersects exactly two picked objects that each reduce to a single planar brep face, deletes
    /// the inputs and adds the result with the first object's attributes.
    /// </summary>
    public class
      PlanarIntersectionCommand : Command
    {
        public override string EnglishName { get { return LOC.COMMANDNAME("PlanarIntersection"); } }

        /// <summary>
        /// Returns Cancel when picking is cancelled, ended with Enter or yields other than two
        /// objects, and returns Nothing when a pick has no single planar face or the intersection
        /// fails.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            int i;
            // The model tolerance is floored at SqrtEpsilon so that a zero or tiny tolerance never
            // reaches the intersection or hatch creation.
            double tol = doc.ModelAbsoluteTolerance;
            if (tol < RhinoMath.SqrtEpsilon)
                tol = RhinoMath.SqrtEpsilon;

            // Select surfaces
            GetObject go = new GetObject
            {
                SubObjectSelect = false
            };

            go.SetCommandPrompt(Localization.LocalizeString("Select coplanar surfaces and hatches to intersect", 2016));
            go.GeometryFilter = ObjectType.Surface | ObjectType.Hatch;
            go.AcceptNothing(true);
            // Exactly two objects are required; because AcceptNothing is on, pressing Enter
            // returns Nothing, which the check below turns into Cancel.
            GetResult res = go.GetMultiple(2,2);
            // User input
            if (res == GetResult.Cancel)
                return Result.Cancel;

            if (res != GetResult.Object) return Result.Cancel;
            if (go.ObjectCount != 2)
                return Result.Cancel;
            // Attributes and the hatch pattern come only from the first pick, so a surface picked
            // first makes brep output even when the second pick is a hatch.
            ObjectAttributes attr = go.Object(0).Object().Attributes;
            Hatch hatch = go.Object(0).Hatch();

            bool has_hatch = hatch is not null;


            var breps = new List<Brep>(go.ObjectCount);
            var objs = new List<RhinoObject>(go.ObjectCount);

            // Each pick is reduced to a brep by the helper, and unusable picks are skipped; breps
            // and objs therefore stay index-parallel, and any skip leaves fewer than two entries.
            for (i = 0; i < go.ObjectCount; i++)
            {
                ObjRef objref = go.Object(i);
                Brep brep = PlanarBooleanCommandHelper.GetPlanarObjectBrep(objref);
                if (brep == null || brep.Faces.Count != 1 || !brep.Faces[0].IsPlanar())
                    continue;
                breps.Add(brep);
                objs.Add(objref.Object());
            }
            if (breps.Count != 2)
                return Result.Nothing;

            // Receives the derivative output of Evaluate; with a derivative count of 0 it carries
            // nothing that is used.
            Vector3d[] der = null;



            // make constructing plane from the first face's normal at its domain center
            Surface n_srf = breps[0].Faces[0];
            // The plane is built at the parameter midpoint of the first face, e.g. a domain of
            // [0,10] by [0,4] is evaluated at u=5, v=2.
            double u = n_srf.Domain(0).Mid;
            double v = n_srf.Domain(1).Mid;
            Vector3d  normal = n_srf.NormalAt(u,v);
            Plane constructing_plane = new Plane();

            // When evaluation fails, the world XY plane is used as the constructing plane instead.
            if (n_srf.Evaluate(u, v,0, out Point3d n_point, out der))
            {
         
                constructing_plane = new Plane(n_point, normal);
            }
            else constructing_plane = Plane.WorldXY;
            



            // A null result returns before anything is deleted, so a failed intersection leaves
            // the original objects in the document.
            Brep[] pIntersected = Brep.CreatePlanarIntersection(breps[0], breps[1], constructing_plane, tol);
            if (pIntersected is null)
                return Result.Nothing;



            // Delete original surfaces
            for (i = 0; i < objs.Count; i++)
            {
                // Deletion happens only after a successful intersection and removes the document
                // objects collected alongside the breps.
                doc.Objects.Delete(objs[i]);
            }
         
            // For hatch output, each face of each result brep is turned into its loop curves and
            // re-hatched with the first hatch's pattern index, rotation and scale; one face may
            // yield several hatches.
            if (has_hatch)  // apply hatch
            {
                // make curve from surface
                for (i=0; i <pIntersected.Length; i++ )
                foreach (BrepFace bf in pIntersected[i].Faces) { 
                    PlanarBooleanCommandHelper.GetFaceLoopCurves(doc, bf, out var curves, tol);
                    var newhatch = Hatch.Create(curves,hatch.PatternIndex,hatch.PatternRotation,hatch.PatternScale,tol);
                    for (int j = 0, count = newhatch.Length; j < count; j++)
                    {
                        doc.Objects.AddHatch(newhatch[j], attr);
                    }
                }
            } else
            {
                // For surface input, each result brep is added unchanged with the first object's
                // attributes.
                for (i = 0; i < pIntersected.Length; i++)
                    doc.Objects.Add(pIntersected[i], attr);
            }
         
            

            doc.Views.Redraw();

       
            return Result.Success;
           
        }
    }

    /// <summary>
    /// Hidden test command named TestLeaderAddPoint: picks a leader, then a point on its polyline,
    /// and inserts that point as a new vertex.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class PointOnCurve : Command
    {
        /// <summary>
        /// Point getter constrained to a polyline curve that draws the polyline dotted during
        /// dragging, so the insertion path stays visible.
        /// </summary>
        public class GetPolygonPoint : GetPoint
        {
            private Polyline m_pline;

            public GetPolygonPoint(PolylineCurve pc)
            {
                m_pline = pc.ToPolyline();
                // Passing false keeps the picked point on the curve rather than allowing points
                // off it.
                Constrain(pc, false);
            }

            protected override void OnDynamicDraw(GetPointDrawEventArgs e)
            {
                e.Display.DrawDottedPolyline(m_pline, Color.Black, false);
                // The base call keeps Rhino's default dynamic drawing, such as the tracking point,
                // on top of the dotted polyline.
                base.OnDynamicDraw(e);
            }
        }
        public override string EnglishName
        {
            get { return "TestLeaderAddPoint"; }
        }

        /// <summary>
        /// Returns the index before which the new point goes, or 0 when the point pick ends without
        /// a point. It re-prompts until the picked parameter t lies more than 0.001 inside some
        /// segment. With vertex parameters 0, 1, 2 and t=1.5, i=1 fails because 1-1.5&lt;0; i=2
        /// passes because 1.5-1 and 2-1.5 both exceed 0.001, giving 2. A pick within 0.001 of a
        /// vertex matches no segment and loops again.
        /// </summary>
        private int GetNewControlPoint(Leader leader, ref Point3d new_cv)
        {
            Point3d[] cvs = leader.Points3D;
            List<Point3d> cvList = new List<Point3d>(cvs.Length);
            cvList = cvs.ToList();
            PolylineCurve pc = new PolylineCurve(cvList);
            int idx = 0;
            while (0 == idx)
            {
                // A fresh getter is built on each pass; the Constrain call repeats the
                // constructor's constraint.
                GetPolygonPoint gp = new GetPolygonPoint(pc);
                gp.Constrain(pc, false);
                if (GetResult.Point != gp.Get())
                    return 0;
                new_cv = gp.Point();
                // Reads the curve parameter of the picked point on the constraining polyline.
                gp.PointOnCurve(out double t);
                int count = cvList.Count;
                // minT carries the lower parameter of the segment under test, starting at the
                // domain start and advancing to each vertex's parameter.
                double minT = pc.Domain.Min;
                for (int i = 1; i < count; i++)
                {
                    if (pc.ClosestPoint(cvList[i], out double tTemp) && t - minT > 0.001 && tTemp - t > 0.001)
                    {
                        idx = i;
                        break;
                    }
                    minT = tTemp;
                }
            }
            return idx;
        }
        /// <summary>
        /// Object getter that accepts only leader objects whose geometry is a Leader, leaving every
        /// other check to the base filter.
        /// </summary>
        private class GetLeader : GetObject
        {
            public override bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
            {
                LeaderObject leader = rhObject as LeaderObject;
                Leader crv = geometry as Leader;
                if (null == leader || null == crv)
                    return false;
                return base.CustomGeometryFilter(rhObject, geometry, componentIndex);
            }
        }
        /// <summary>
        /// Any failed pick, a non-leader object or a leader without geometry returns Failure, as
        /// does leaving the point pick, which yields index 0.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            GetLeader go = new GetLeader();
            go.GeometryFilter = ObjectType.Annotation;
            if (go.Get() != GetResult.Object)
                return Result.Failure;
            ObjRef objref = go.Object(0);
            LeaderObject leader_object = objref.Object() as LeaderObject;
            if (null == leader_object)
                return Result.Failure;
            Leader crv = leader_object.LeaderGeometry;
            if (null == crv)
                return Result.Failure;
            Point3d new_cv = new Point3d();
            int insert_idx = GetNewControlPoint(crv, ref new_cv);
            if (0 == insert_idx)
                return Result.Failure;
            if (insert_idx > 0) // cancel = 0, done = -1
            {
                // new_crv ends up referring to the same Leader as crv; its points are then
                // replaced by the list with the new vertex inserted, and the document object is
                // replaced with it.
                Leader new_crv = new Leader();
                new_crv = crv;
                List<Point3d> cvList = new List<Point3d>(crv.Points3D.ToList());

                // Inserting at insert_idx places the point between vertices insert_idx-1 and
                // insert_idx, e.g. index 2 lands between the second and third vertex.
                cvList.Insert(insert_idx, new_cv);
                new_crv.Points3D = cvList.ToArray();
                doc.Objects.Replace(objref, new_crv);
                return Result.Success;
            }
            return Result.Failure;
        }
    }

    /// <summary>
    /// Transparent command that sets OneView options, persists them and turns the viewport watching
    /// on or off.
    /// </summary>
    [CommandStyle(Style.Transparent)]
    public class OneViewCommand : Command
    {
        public override string EnglishName { get { return LOC.COMMANDNAME("OneView"); } }

        /// <summary>
        /// Localized No/Yes labels shared by every toggle option.
        /// </summary>
        private readonly string m_no_string = (string)Localization.LocalizeCommandOptionValue("No", 1959);
        private readonly string m_yes_string = (string)Localization.LocalizeCommandOptionValue("Yes", 1960);
        /// <summary>
        /// True if this command is active and watching viewport changes.
        /// </summary>
        private bool Active { get; set; }

        /// <summary>
        /// Settings key for the enabled flag, read by ApplySavedState and RunCommand and written by
        /// SetEnabled and RunCommand.
        /// </summary>
        internal const string ONE_VIEW_ENABLED = "ONE_VIEW_Enabled";

        /// <summary>
        /// Held in radians: the saved value in degrees times ONE_DEGREE, so the default 10 becomes
        /// about 0.1745.
        /// </summary>
        private double StickyAngle { get; set; }

        /// <summary>
        /// Controls only whether ExecuteOperations changes construction planes; the label overlay
        /// runs independently of it.
        /// </summary>
        private bool IsUpdateCPlaneActive { get; set; }

        /// <summary>
        /// When set, a perspective view with no candidate within the sticky angle is returned to
        /// the world Top plane.
        /// </summary>
        private bool ReturnToTopCPlane { get; set; }

        /// <summary>
        /// To maximize the new placed parallel view, or not to.
        /// </summary>
        private bool Maximize { get; set; }

        /// <summary>
        /// The parallel view lens lengths.
        /// </summary>
        private double ParallelViewLensLength { get; set; }

        /// <summary>
        /// Decides whether CustomOverlayDraw is subscribed to DrawForeground.
        /// </summary>
        private bool DrawPredictiveLabels { get; set; }

        const double ONE_DEGREE = (Math.PI / 180.0);
        const string ONE_VIEW_ANGLE_OPTION = "ONE_VIEW_Angle";
        const string ONE_VIEW_UPDATE_CPLANE = "ONE_VIEW_UpdateCPlane";
        const string ONE_VIEW_RETURN_TO_TOP = "ONE_VIEW_ReturnCPlaneToTop";
        const string ONE_VIEW_MAXIMIZE = "ONE_VIEW_Maximize";
        const string ONE_VIEW_LABEL = "ONE_VIEW_ViewLabel";

        /// <summary>
        /// The compass directions.
        /// </summary>
        static readonly Plane[] g_directions = new[]
        {
      new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis),
      new Plane(Point3d.Origin, Vector3d.XAxis, -Vector3d.YAxis),
      new Plane(Point3d.Origin, Vector3d.YAxis, Vector3d.ZAxis),
      new Plane(Point3d.Origin, -Vector3d.YAxis, Vector3d.ZAxis),
      new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis),
      new Plane(Point3d.Origin, -Vector3d.XAxis, Vector3d.ZAxis),
    };

        /// <summary>
        /// Entry i colours the label for g_directions[i]. This array, g_font_colors and g_names are
        /// parallel and ordered Top, Bottom, Right, Left, Front, Back, whose plane normals are +Z,
        /// −Z, +X, −X, −Y, +Y.
        /// </summary>
        static readonly Color[] g_rect_colors = new[]
        {
      Color.Blue, Color.LightBlue,
      Color.Pink, Color.DarkRed,
      Color.LightGreen, Color.DarkGreen
    };

        static readonly Color[] g_font_colors = new[]
        {
      Color.White, Color.Black,
      Color.Black, Color.White,
      Color.Black, Color.White
    };

        static readonly string[] g_names = new[]
        {
      Localization.LocalizeString("Top", 890),
      Localization.LocalizeString("Bottom", 891),
      Localization.LocalizeString("Right", 892),
      Localization.LocalizeString("Left", 893),
      Localization.LocalizeString("Front", 894),
      Localization.LocalizeString("Back", 895)
    };

        /// <summary>
        /// Application-wide settings, so the options and enabled flag are shared by every document.
        /// </summary>
        private static PersistentSettings OneViewSettings =>
          PersistentSettings.RhinoAppSettings;

        /// <summary>
        /// Prefers the application-wide value and falls back to the command's own Settings, with
        /// the given default, when the key is absent.
        /// </summary>
        private double SavedDouble(string key, double defaultValue)
        {
            if (!OneViewSettings.TryGetDouble(key, out double v))
                return Settings.GetDouble(key, defaultValue);
            return v;
        }

        private bool SavedBool(string key, bool defaultValue)
        {
            if (!OneViewSettings.TryGetBool(key, out bool v))
                return Settings.GetBool(key, defaultValue);
            return v;
        }

        /// <summary>
        /// Starts watching only when the stored enabled flag exists and is true; a missing key
        /// leaves OneView off.
        /// </summary>
        internal void ApplySavedState()
        {
            if (!OneViewSettings.TryGetBool(ONE_VIEW_ENABLED, out bool on) || !on)
                return;
            StartFromSettings();
        }

        /// <summary>
        /// Starts or stops watching, then stores the flag, registering false as its default first.
        /// </summary>
        internal void SetEnabled(bool on)
        {
            if (on)
                StartFromSettings();
            else
                StopWatching();

            OneViewSettings.SetDefault(ONE_VIEW_ENABLED, false);
            OneViewSettings.SetBool(ONE_VIEW_ENABLED, on);
            RhinoDoc.ActiveDoc?.Views.Redraw();
        }

        /// <summary>
        /// Reloads every option from the saved values, then subscribes. Removing before adding
        /// keeps a single subscription however often this runs. The label handler is removed and
        /// re-added only when labels are on.
        /// </summary>
        private void StartFromSettings()
        {
            Active = true;
            StickyAngle = ONE_DEGREE * SavedDouble(ONE_VIEW_ANGLE_OPTION, 10.0);
            IsUpdateCPlaneActive = SavedBool(ONE_VIEW_UPDATE_CPLANE, true);
            ReturnToTopCPlane = SavedBool(ONE_VIEW_RETURN_TO_TOP, true);
            DrawPredictiveLabels = SavedBool(ONE_VIEW_LABEL, true);
            Maximize = SavedBool(ONE_VIEW_MAXIMIZE, true);
            ParallelViewLensLength = 50.0;

            DisplayPipeline.CalculateBoundingBox -= ExecuteOperations;
            DisplayPipeline.CalculateBoundingBox += ExecuteOperations;
            DisplayPipeline.DrawForeground -= CustomOverlayDraw;
            if (DrawPredictiveLabels)
                DisplayPipeline.DrawForeground += CustomOverlayDraw;
        }

        /// <summary>
        /// Clears Active and detaches both display handlers, leaving the saved settings untouched.
        /// </summary>
        private void StopWatching()
        {
            Active = false;
            DisplayPipeline.CalculateBoundingBox -= ExecuteOperations;
            DisplayPipeline.DrawForeground -= CustomOverlayDraw;
        }

        /// <summary>
        /// The Enabled toggle starts at Yes when no flag is stored, because a failed TryGetBool
        /// makes the expression true. The angle option is limited to 1–45 degrees.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            ParallelViewLensLength = 50.0;

            // 'Enabled' flag stored in RhinoAppSettings so it is shared across
            // documents.
            var opt_bool_enabled = new OptionToggle(
              !OneViewSettings.TryGetBool(ONE_VIEW_ENABLED, out bool e) || e,
              m_no_string, m_yes_string);

            var opt_dbl_angle = new OptionDouble(
              SavedDouble(ONE_VIEW_ANGLE_OPTION, 10.0),
              1.0, 45.0);
            var opt_bool_update_cplane = new OptionToggle(
              SavedBool(ONE_VIEW_UPDATE_CPLANE, true),
              m_no_string, m_yes_string);
            var opt_bool_return_to_top = new OptionToggle(
              SavedBool(ONE_VIEW_RETURN_TO_TOP, true),
              m_no_string, m_yes_string);
            var opt_bool_label = new OptionToggle(
              SavedBool(ONE_VIEW_LABEL, true),
              m_no_string, m_yes_string);
            var opt_bool_maximize_view = new OptionToggle(
              SavedBool(ONE_VIEW_MAXIMIZE, true),
              m_no_string, m_yes_string);

            var go = new GetOption();
            go.AcceptNothing(true);
            // Options are re-added on every pass, so ReturnCPlaneToTop appears only while
            // UpdateCPlane is Yes. Enter ends the loop and applies the options; Cancel returns
            // without saving anything.
            while (true)
            {
                go.ClearCommandOptions();
                go.SetCommandPrompt(string.Format(Localization.LocalizeString("Set options for {0}", 882), LocalName));
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("Enabled", 1927), ref opt_bool_enabled);
                go.AddOptionDouble(Localization.LocalizeCommandOptionName("Angle", 1928), ref opt_dbl_angle);
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("UpdateCPlane", 1929), ref opt_bool_update_cplane);
                if (opt_bool_update_cplane.CurrentValue)
                {
                    go.AddOptionToggle(Localization.LocalizeCommandOptionName("ReturnCPlaneToTop", 1957), ref opt_bool_return_to_top);
                }
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("ViewLabel", 1958), ref opt_bool_label);
                go.AddOptionToggle(Localization.LocalizeCommandOptionName("MaximizePerspective", 1286), ref opt_bool_maximize_view);

                var res = go.Get();

                if (res == GetResult.Cancel) return go.CommandResult();

                if (res == GetResult.Nothing) break;
            }


            // The chosen angle is converted to radians, e.g. 10 degrees becomes about 0.1745.
            StickyAngle = ONE_DEGREE * opt_dbl_angle.CurrentValue;
            IsUpdateCPlaneActive = opt_bool_update_cplane.CurrentValue;
            DrawPredictiveLabels = opt_bool_label.CurrentValue;
            // The return-to-top value is stored even when UpdateCPlane is No, keeping the toggle's
            // last value for later.
            ReturnToTopCPlane = opt_bool_return_to_top.CurrentValue;
            Maximize = opt_bool_maximize_view.CurrentValue;
            Active = opt_bool_enabled.CurrentValue;

            OneViewSettings.SetDefault(ONE_VIEW_ENABLED, false);
            OneViewSettings.SetBool(ONE_VIEW_ENABLED, Active);
            OneViewSettings.SetDouble(ONE_VIEW_ANGLE_OPTION, opt_dbl_angle.CurrentValue);
            OneViewSettings.SetBool(ONE_VIEW_UPDATE_CPLANE, IsUpdateCPlaneActive);
            OneViewSettings.SetBool(ONE_VIEW_LABEL, DrawPredictiveLabels);
            OneViewSettings.SetBool(ONE_VIEW_RETURN_TO_TOP, ReturnToTopCPlane);
            OneViewSettings.SetBool(ONE_VIEW_MAXIMIZE, Maximize);

            // The option objects are disposed only after their values have been copied and saved.
            opt_dbl_angle.Dispose();
            opt_bool_enabled.Dispose();
            opt_bool_update_cplane.Dispose();
            opt_bool_return_to_top.Dispose();
            opt_bool_label.Dispose();

            // Enabling attaches the handlers with remove-then-add, and the label handler is
            // attached or removed according to the label option.
            if (Active)
            {
                if (Maximize) MaximizePerspectiveView(doc);
                DisplayPipeline.CalculateBoundingBox -= ExecuteOperations;
                DisplayPipeline.CalculateBoundingBox += ExecuteOperations;
                if (DrawPredictiveLabels)
                {
                    DisplayPipeline.DrawForeground -= CustomOverlayDraw;
                    DisplayPipeline.DrawForeground += CustomOverlayDraw;
                }
                else
                {
                    DisplayPipeline.DrawForeground -= CustomOverlayDraw;
                }
                RhinoApp.WriteLine(Localization.LocalizeString("{0} command is now enabled.", 888), LocalName);
            }
            else
            {
                DisplayPipeline.CalculateBoundingBox -= ExecuteOperations;
                DisplayPipeline.DrawForeground -= CustomOverlayDraw;
                RhinoApp.WriteLine(Localization.LocalizeString("{0} command is now disabled.", 889), LocalName);
            }
            doc.Views.Redraw();
            return Result.Success;
        }

        /// <summary>
        /// Walks the views in order and stops at whichever comes first: a maximized view, which
        /// leaves the layout alone, or a docked perspective view with a valid camera and frustum,
        /// which is then maximized.
        /// </summary>
        private void MaximizePerspectiveView(RhinoDoc doc)
        {
            bool maximized = false;
            RhinoView temp_perspective_view = null;

            foreach (var view in doc.Views)
            {
                if (view.Maximized)
                {
                    maximized = true;
                    break;
                }

                if (view.ActiveViewport.IsPerspectiveProjection && !view.Floating && view.ActiveViewport.IsValidCamera && view.ActiveViewport.IsValidFrustum)
                {
                    temp_perspective_view = view;
                    break;
                }
            }

            // leave the layout alone if a view is already maximized
            if (maximized)
            {
                return;
            }

            if (temp_perspective_view is not null)
            {
                temp_perspective_view.Maximized = true;
            }

        }

        /// <summary>
        /// CalculateBoundingBox fires for each viewport on every redraw, so the construction plane
        /// is re-evaluated as the camera moves.
        /// </summary>
        private void ExecuteOperations(object sender, CalculateBoundingBoxEventArgs e)
        {
            if (e == null || e.Viewport == null)
                return;
            RhinoViewport vp = e.Viewport;
            RhinoDoc doc = e.RhinoDoc;
            ExecuteOperations(vp, doc);
        }

        /// <summary>
        /// Works only on perspective viewports outside layouts. A candidate within the sticky angle
        /// is applied when updating is on; otherwise, with both update and return-to-top on, the
        /// world Top plane is set. Exceptions are reported instead of escaping into the display
        /// pipeline.
        /// </summary>
        private void ExecuteOperations(RhinoViewport viewport, RhinoDoc doc)
        {
            try
            {
                if (viewport is null) return;

                if (!viewport.IsPerspectiveProjection) return;

                if (viewport.ParentView is RhinoPageView) return;

                if (FindBestCandidateCPlane(doc, viewport.CameraDirection, g_directions, out int best_plane_index, out bool use_cplane, out double _))
                {
                    if (IsUpdateCPlaneActive)
                    {
                        if (use_cplane) // Use an existing construction plane.
                        {
                            // When use_cplane is true, best_plane_index indexes the document's
                            // named construction planes rather than g_directions.
                            viewport.SetConstructionPlane(doc.NamedConstructionPlanes[best_plane_index]);
                        }
                        else // Use a world plane.
                        {
                            // UpdateCPlane leaves the viewport alone when it already holds the
                            // plane, so redraws do not reset it on every frame.
                            UpdateCPlane(viewport, g_directions[best_plane_index]);
                        }
                    }
                }
                else if (IsUpdateCPlaneActive && ReturnToTopCPlane)
                {
                    UpdateCPlane(viewport, g_directions[0]);
                }

            }
            catch (Exception ex)
            {
                Rhino.Runtime.HostUtils.ExceptionReport(ex);
            }
        }

        /// <summary>
        /// Matches planes by exact Z-axis equality, so only an exactly axis-aligned normal gets a
        /// world name; anything else is labelled User, white with black text.
        /// </summary>
        private void GetConstructionPlaneNameAndColor(Plane plane, out string name, out Color color, out Color fontColor)
        {
            for (int i = 0; i < g_directions.Length; i++)
            {
                if (g_directions[i].ZAxis == plane.ZAxis)
                {
                    name = g_names[i];
                    color = g_rect_colors[i];
                    fontColor = g_font_colors[i];
                    return;
                }
            }
            name = Localization.LocalizeString("User", 896);
            color = Color.White;
            fontColor = Color.Black;
        }


        /// <summary>
        /// Draws a small label in the top-right corner of perspective, non-layout viewports.
        /// Without a candidate within the sticky angle it shows the current construction plane in
        /// parentheses; otherwise it shows the plane that would be snapped to.
        /// </summary>
        private void CustomOverlayDraw(object sender, DrawEventArgs drawEventArgs)
        {
            try
            {
                if (drawEventArgs is null || drawEventArgs.Display is null)
                    return;

                // Hide the indicator in PDFs / print / capture-to-file. DrawForeground
                // runs for view captures and was painting the label on top of the render.
                if (drawEventArgs.Display.IsPrinting || drawEventArgs.Display.IsInViewCapture)
                    return;

                RhinoViewport vp = drawEventArgs.Viewport;
                if (vp is null) return;

                if (!vp.IsPerspectiveProjection) return;

                if (drawEventArgs.Display.IsPrinting || drawEventArgs.Display.IsInViewCapture)
                    return;

                // DrawForeground also runs for off-screen capture contexts
                // independently of IsInViewCapture — skip that context.
                if (drawEventArgs.Display.DisplayPipelineAttributes.ContextForDraw == DisplayPipelineAttributes.ContextsForDraw.ViewCapture)
                    return;

                if (vp.ParentView is RhinoPageView)
                    return;

                var view_size = vp.Size;
                string label;
                Color rect_color;
                Color font_color;


                if (!FindBestCandidateCPlane(drawEventArgs.RhinoDoc, vp.CameraDirection, g_directions, out int best_plane_index, out bool custom_plane, out _))
                {
                    ConstructionPlane actual_cplane = drawEventArgs.Viewport.GetConstructionPlane();
                    // A named current plane gets a light grey box; an unnamed one is matched
                    // against the world directions by its normal.
                    if (!string.IsNullOrEmpty(actual_cplane.Name))
                    {
                        label = actual_cplane.Name;
                        rect_color = Color.FromArgb(240, 240, 240);
                        font_color = Color.Black;
                    }
                    else
                    {
                        GetConstructionPlaneNameAndColor(drawEventArgs.Viewport.ConstructionPlane(), out label, out rect_color, out font_color);
                    }

                    label = "(" + label + ")";

                }
                else
                {
                    if (custom_plane)
                    {
                        label = drawEventArgs.RhinoDoc.NamedConstructionPlanes[best_plane_index].Name;
                        rect_color = Color.FromArgb(240, 240, 240);
                        font_color = Color.Black;
                    }
                    else
                    {
                        Plane best_plane = g_directions[best_plane_index];
                        GetConstructionPlaneNameAndColor(best_plane, out label, out rect_color, out font_color);
                    }
                }

                // Sizes scale with DPI: at DpiScale 1.5 the box is 72 by 21 pixels with 18-pixel
                // text.
                float scale = drawEventArgs.Display.DpiScale;
                int height = (int)(14.0f * scale);
                int width = (int)(48.0f * scale);
                int txt_height = (int)(12.0f * scale);

                // At scale 1 in an 800-pixel-wide view, the box spans x=747 to 795 and y=7 to 21,
                // and the text is centred at (771, 13), midway across the box since 48/2 is 24.
                var text_point = new Point2d(view_size.Width - 5.0f * scale - width / 2, height - 1.0f * scale);

                var rectangle = new Rectangle((int)(view_size.Width - 5.0f * scale - width), (int)(height - 7.0f * scale), width, height);
                // Border and fill use the same colour, so the box reads as a solid block.
                drawEventArgs.Display.Draw2dRectangle(rectangle, rect_color, 0, rect_color);
                drawEventArgs.Display.Draw2dText(label, font_color, text_point, true, txt_height);
            }
            catch (Exception e)
            {
                Rhino.Runtime.HostUtils.ExceptionReport(e);
            }
        }

        /// <summary>
        /// Returns false without touching the viewport when the origin is within ZeroTolerance and
        /// every axis points the same way within 0.1 degrees; IsParallelTo returns 1 only for
        /// same-direction vectors. Otherwise it clears the name so the label stops showing an
        /// earlier named plane, sets the plane and returns true.
        /// </summary>
        private static bool UpdateCPlane(RhinoViewport viewport, Plane plane)
        {
            ConstructionPlane cplane = viewport.GetConstructionPlane();

            if (cplane.Plane.Origin.DistanceTo(plane.Origin) < RhinoMath.ZeroTolerance)
                if (1 == cplane.Plane.XAxis.IsParallelTo(plane.XAxis, RhinoMath.ToRadians(0.1)))
                    if (1 == cplane.Plane.YAxis.IsParallelTo(plane.YAxis, RhinoMath.ToRadians(0.1)))
                        if (1 == cplane.Plane.ZAxis.IsParallelTo(plane.ZAxis, RhinoMath.ToRadians(0.1)))
                            return false;

            cplane.Name = "";
            cplane.Plane = plane;
            viewport.SetConstructionPlane(cplane);
            return true;
        }

        /// <summary>
        /// The Atan2 numerator is the triple product (v1 × v2)·sign, so the result lies in (−π, π].
        /// Its sign tells which way v1 turns to v2 about sign; e.g. v1=X, v2=Y gives π/2 with
        /// sign=Z and −π/2 with sign=−Z.
        /// </summary>
        double SignedAngle(Vector3d v1, Vector3d v2, Vector3d sign)
        {
            double dot = v1 * v2;
            return Math.Atan2(
                ((v1.X * v2.Y * sign.Z) + (v2.X * sign.Y * v1.Z) + (sign.X * v1.Y * v2.Z)
                 - (v1.Z * v2.Y * sign.X) - (v2.Z * sign.Y * v1.X) - (sign.Z * v1.Y * v2.X)),
                dot);
        }

        /// <summary>
        /// The camera direction is reversed so it can be compared with plane normals facing the
        /// viewer; looking straight down gives +Z, matching Top. Being a struct copy, the reversal
        /// does not affect the caller. Named planes win outright within StickyAngle. Otherwise
        /// world planes must beat the named angle strictly: a named plane at 15° loses to Top at
        /// 12°, and with a 10° sticky angle the result is false.
        /// </summary>
        private bool FindBestCandidateCPlane(RhinoDoc doc, Vector3d cameraDir, Plane[] directions, out int planeI, out bool custom, out double angleDist)
        {
            // custom:
            //      False        use a world cplane
            //      True        use a custom cplane

            // planeI:
            //      -1            no tested viable plane
            //      Else        index of the plane (in either custom or directions)

            cameraDir.Reverse();

            custom = true;
            angleDist = double.PositiveInfinity;
            planeI = -1;

            if (doc is not null)
            {
                planeI = FindNearestPlaneCustoms(cameraDir, out angleDist, doc.NamedConstructionPlanes);
                if (-1 != planeI)
                    if (angleDist <= StickyAngle)
                        return true;
            }

            FindNearestPlane(cameraDir, ref angleDist, directions, ref custom, ref planeI);

            if (-1 == planeI)
                return false;

            return angleDist <= StickyAngle;
        }


        /// <summary>
        /// Replaces the best match only when strictly closer, so on ties the earlier direction or
        /// the named plane found before is kept.
        /// </summary>
        private static void FindNearestPlane(Vector3d cameraDir, ref double difference,
          Plane[] directions, ref bool custom, ref int bestI)
        {
            for (int i = 0; i < directions.Length; i++)
            {
                double angle = Vector3d.VectorAngle(directions[i].ZAxis, cameraDir);
                if (angle < difference)
                {
                    difference = angle;
                    bestI = i;
                    custom = false;
                }
            }
        }


        /// <summary>
        /// Returns -1 with an infinite difference when the table is empty, which leaves the
        /// world-plane search unrestricted.
        /// </summary>
        private static int FindNearestPlaneCustoms(Vector3d cameraDir, out double difference, NamedConstructionPlaneTable cPlanes)
        {
            int planeI = -1;
            difference = double.PositiveInfinity;

            int count = cPlanes.Count;
            for (int i = 0; i < count; i++)
            {
                double angle = Vector3d.VectorAngle(cPlanes[i].Plane.ZAxis, cameraDir);
                if (angle < difference)
                {
                    difference = angle;
                    planeI = i;
                }
            }
            return planeI;
        }

    }


    // Raises RightMouseDrag while the right mouse button is held during
    // mouse moves and on its release. The single instance is created by the
    // static constructor and stays enabled.
    class IxvatecModeMouseCallback : MouseCallback
    {
        /// <summary>
        /// Since a static constructor runs before any static member is first used, subscribing to
        /// RightMouseDrag is enough to create and enable the callback.
        /// </summary>
        private static IxvatecModeMouseCallback g_instance_callback;
        private IxvatecModeMouseCallback()
        {
            // Setting Enabled registers the callback so Rhino starts routing mouse events to the
            // overrides below.
            Enabled = true;
        }

        static IxvatecModeMouseCallback()
        {
            g_instance_callback = new IxvatecModeMouseCallback();
        }

        public static event EventHandler<MouseCallbackEventArgs> RightMouseDrag;

        /// <summary>
        /// The base handler runs first; the right button is tested as a flag, so it matches even
        /// with other buttons held.
        /// </summary>
        protected override void OnMouseMove(MouseCallbackEventArgs e)
        {
            base.OnMouseMove(e);
            if ((e.MouseButton & MouseButton.Right) != 0)
                OnMouseDrag_Right(e);
        }

        protected override void OnMouseUp(MouseCallbackEventArgs e)
        {
            base.OnMouseUp(e);
            if ((e.MouseButton & MouseButton.Right) != 0)
                OnMouseDrag_Right(e);
        }

        private void OnMouseDrag_Right(MouseCallbackEventArgs e)
        {
            // The sender passed to subscribers is the active viewport of the view that raised the
            // event, not this callback.
            RightMouseDrag?.Invoke(e.View.ActiveViewport, e);
        }
    }
}
