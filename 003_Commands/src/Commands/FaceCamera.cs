/*
 * Lets the user pick flat objects and rotates each one in place about its bounding-box center so
 * it faces the active view's camera. RunCommand reads the camera frame and construction plane,
 * then runs a selection loop whose Orientation toggle is saved in the command settings. It hands
 * each picked object to TryGetFacingTransform, which gets the object's plane from
 * TryGetObjectPlane; the selection filter calls the same plane test. In vertical mode the object
 * only turns about the construction-plane Z axis. Otherwise its plane is mapped onto a plane
 * spanned by the camera's X and Y axes.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
    /// <summary>
    /// Rotate selected planar objects to face the active view's camera.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class FaceCamera : Command
    {
        /// <summary>
        /// Settings key for the Orientation toggle. It is read before selection and written only
        /// after objects are picked, so a cancelled run keeps the previous choice.
        /// </summary>
        private const string VerticalSettingKey = "VerticalOrientation";

        public override string EnglishName => "TestFaceCamera";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view == null)
                return Result.Failure;

            // Without a camera frame there is no direction to face, so the command fails before
            // prompting.
            if (!view.ActiveViewport.GetCameraFrame(out Plane cameraFrame))
            {
                RhinoApp.WriteLine("Unable to determine the camera orientation of the active view.");
                return Result.Failure;
            }

            // The construction plane's Z axis serves as "up" in vertical mode.
            var constructionPlane = view.ActiveViewport.ConstructionPlane();

            // Defaults to true, so vertical mode is used until the user changes it.
            var vertical = Settings.GetBool(VerticalSettingKey, true);
            var tolerance = doc.ModelAbsoluteTolerance;

            var go = new GetObject();
            go.SetCommandPrompt("Select planar objects to face the camera");
            go.GeometryFilter = ObjectType.Surface | ObjectType.Brep | ObjectType.Mesh | ObjectType.SubD;
            go.SubObjectSelect = false;
            go.GroupSelect = true;
            // Runs the same plane test the transform uses, so only objects that can yield a plane
            // within model tolerance can be picked.
            go.SetCustomGeometryFilter((rhObject, geometry, componentIndex) => TryGetObjectPlane(geometry, tolerance, out _));

            GetResult res;
            OptionToggle toggle;
            // Each option click returns GetResult.Option. The toggle is rebuilt and the options
            // cleared so the prompt shows the current value, then the prompt repeats; any other
            // result leaves the loop.
            while (true)
            {
                toggle = new OptionToggle(vertical, "CameraPlane", "Vertical");
                go.ClearCommandOptions();
                go.AddOptionToggle("Orientation", ref toggle);
                // Requires at least one object, with no upper limit.
                res = go.GetMultiple(1, 0);
                if (res != GetResult.Option)
                    break;
                vertical = toggle.CurrentValue;
            }

            // Cancel or an empty pick returns the getter's result, and the setting stays unsaved.
            if (res != GetResult.Object)
                return go.CommandResult();

            Settings.SetBool(VerticalSettingKey, vertical);

            var rotated = 0;
            foreach (var objRef in go.Objects())
            {
                var geometry = objRef.Geometry();
                // Objects whose plane or projected directions cannot be found are skipped and not
                // counted.
                if (geometry == null || !TryGetFacingTransform(geometry, cameraFrame, constructionPlane, vertical, tolerance, out var xform))
                    continue;
                if (!xform.IsValid)
                    continue;

                // Replaces the original object; Guid.Empty signals a failed transform, which is
                // not counted.
                if (doc.Objects.Transform(objRef, xform, true) != Guid.Empty)
                    rotated++;
            }

            if (rotated > 0)
                doc.Views.Redraw();

            RhinoApp.WriteLine("{0} object{1} rotated to face the camera.", rotated, rotated == 1 ? string.Empty : "s");
            // Nothing rather than Failure when no object turned, for example when every pick was
            // skipped.
            return rotated > 0 ? Result.Success : Result.Nothing;
        }

        /// <summary>
        /// Returns false when no plane is found or a projected direction has zero length; xform is
        /// then the identity.
        /// </summary>
        private static bool TryGetFacingTransform(GeometryBase geometry, Plane cameraFrame, Plane constructionPlane, bool vertical, double tolerance, out Transform xform)
        {
            xform = Transform.Identity;
            if (!TryGetObjectPlane(geometry, tolerance, out var objectPlane))
                return false;

            var center = geometry.GetBoundingBox(true).Center;

            if (vertical)
            {
                var up = constructionPlane.ZAxis;
                // v - (v·up)up drops the component along up. Camera Z (0,0.6,0.8) with up (0,0,1)
                // gives (0,0.6,0), which unitizes to (0,1,0).
                var cameraZ = cameraFrame.ZAxis - cameraFrame.ZAxis * up * up;
                var planeNormalTangent = objectPlane.Normal - objectPlane.Normal * up * up;
                // Unitize fails on a zero vector: the camera looks straight along up, or the
                // object lies flat in the construction plane.
                if (!cameraZ.Unitize() || !planeNormalTangent.Unitize())
                    return false;

                // Match GH_OrientCamera:
                // _Dir3 = camera direction tangent to construction-plane vertical
                // _Dirn = object normal tangent to construction-plane vertical
                // rotation = V.EndAngle(_Dirn, _Dir3, _Dir3), applied about object center
                var angle = Vector3d.VectorAngle(planeNormalTangent, cameraZ, constructionPlane);
                // The angle is measured in the construction plane, so its sign is kept. With the
                // normal along X, the camera along Y and world XY as the plane, it is π/2, and the
                // rotation turns the normal onto the camera direction.
                xform = Transform.Rotation(angle, up, center);
                return true;
            }

            // Moving the origin to the bounding-box center makes the mapping rotate the object in
            // place instead of moving it.
            var target = objectPlane;
            target.Origin = center;
            // The facing plane's normal is camera X × Y, the camera Z axis. PlaneToPlane sends the
            // object's normal there and its X axis onto camera X.
            var facingPlane = new Plane(center, cameraFrame.XAxis, cameraFrame.YAxis);
            xform = Transform.PlaneToPlane(target, facingPlane);
            return true;
        }

        /// <summary>
        /// Accepts single-face breps, surfaces, open meshes and non-solid SubDs. Multi-face breps,
        /// closed meshes and solid SubDs fall through to false.
        /// </summary>
        private static bool TryGetObjectPlane(GeometryBase geometry, double tolerance, out Plane plane)
        {
            plane = Plane.Unset;

            switch (geometry)
            {
                case Brep brep when brep.Faces.Count == 1:
                    return brep.Faces[0].TryGetPlane(out plane, tolerance);

                case Surface surface:
                    return surface.TryGetPlane(out plane, tolerance);

                case Mesh mesh when !mesh.IsClosed:
                    // Open meshes are tested by fitting a plane through all their vertices.
                    return TryFitPlane(mesh.Vertices.ToPoint3dArray(), tolerance, out plane);

                case SubD subd when !subd.IsSolid:
                    return TryFitPlane(ControlNetPoints(subd), tolerance, out plane);

                default:
                    return false;
            }
        }

        /// <summary>
        /// Succeeds only if the fit succeeds, the plane is valid and no point lies farther than
        /// tolerance from it. With tolerance 0.01, a single vertex 0.02 off the plane rejects the
        /// object.
        /// </summary>
        private static bool TryFitPlane(IEnumerable<Point3d> points, double tolerance, out Plane plane)
        {
            plane = Plane.Unset;
            var result = Plane.FitPlaneToPoints(points, out plane, out var maxDeviation);
            return result == PlaneFitResult.Success && plane.IsValid && maxDeviation <= tolerance;
        }

        private static IEnumerable<Point3d> ControlNetPoints(SubD subd)
        {
            // Walks the SubD's linked vertex list from First through Next until null, yielding
            // points lazily as the fitter consumes them.
            for (var vertex = subd.Vertices.First; vertex != null; vertex = vertex.Next)
                yield return vertex.ControlNetPoint;
        }
    }
}
