/*
 * Gets an ellipsoid mesh with vertical and around counts, uses it as the control net of a SubD,
 * and rescales the SubD so its extents match the mesh. The SubD is then added to the document, and
 * the counts, cap and mark-foci option are saved only after the add succeeds.
 */
using System;
using Commands.UI;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

//C# .NET SDK example showing how to create a simple command that gets
//a ellipsoid from the user and adds it to the document.

namespace Commands.Commands
{
    public class SubDEllipsoid : Command
    {
        /// <summary>
        /// Records the instance that the static Instance property returns.
        /// </summary>
        public SubDEllipsoid()
        {
            _instance = this;
        }

        private static SubDEllipsoid _instance;

        ///<summary>The only instance of the SubDEllipsoid command.</summary>
        public static SubDEllipsoid Instance => _instance;

        public override string EnglishName => LOC.COMMANDNAME(nameof(SubDEllipsoid));

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Result rc;
            bool bMarkFoci = Settings.GetBool("MarkFoci", false);

            int count0 = Settings.GetInteger("VerticalFaces", 10);
            int count1 = Settings.GetInteger("AroundFaces", 10);
            bool cap = Settings.GetBool("Cap", true);
            GetEllipsoid ge = new GetEllipsoid();
            ge.MarkFoci = bMarkFoci;
            // Counts and cap come back by reference with the user's choices. Any result other than
            // Success ends the command as Cancel.
            rc = ge.GetMesh(ref count0, ref count1, ref cap, out var new_mesh);
            if (rc != Result.Success)
                return Result.Cancel;

            using (new_mesh)
            {
                // With interpolation off, the mesh vertices act as control points, so the limit
                // surface lies inside the mesh and is smaller. The rescale that follows
                // compensates for that.
                using (SubD subD = SubD.CreateFromMesh(new_mesh,new SubDCreationOptions() { InterpolateMeshVertices = false }))
                {
                    // Must run before AddSubD so that the added object has the mesh's size.
                    var xform = ScaleToBoundingBoxes(new_mesh, subD, ge.Plane);
                    subD.Transform(xform);

                    ObjectAttributes attr = doc.CreateDefaultAttributes();
                    if (System.Guid.Empty == doc.Objects.AddSubD(subD, attr))
                        return Result.Failure;
                }
            }
            doc.Views.Redraw();

            Settings.SetBool("MarkFoci", ge.MarkFoci);
            Settings.SetInteger("VerticalFaces", count0);
            Settings.SetInteger("AroundFaces", count1);
            Settings.SetBool("Cap", cap);

            return rc;
        }

        /// <summary>
        /// Measures both geometries in the coordinates of scalePlane and scales about that plane by
        /// the per-axis ratio of mesh extent to SubD extent. For example, a mesh width of 10 and a
        /// SubD width of 8 give an X factor of 1.25.
        /// </summary>
        static Transform ScaleToBoundingBoxes(GeometryBase geometryBaseOne, GeometryBase geometryBaseTwo, Plane scalePlane)
        {
            var meshBoundingBox = geometryBaseOne.GetBoundingBox(scalePlane);
            var subDBoundingBox = geometryBaseTwo.GetBoundingBox(scalePlane);

            var meshWidth = meshBoundingBox.Max.X - meshBoundingBox.Min.X;
            var meshHeight = meshBoundingBox.Max.Y - meshBoundingBox.Min.Y;
            var meshDepth = meshBoundingBox.Max.Z - meshBoundingBox.Min.Z;

            var subDWidth = subDBoundingBox.Max.X - subDBoundingBox.Min.X;
            var subDHeight = subDBoundingBox.Max.Y - subDBoundingBox.Min.Y;
            var subDDepth = subDBoundingBox.Max.Z - subDBoundingBox.Min.Z;

            var xRatio = meshWidth / subDWidth;
            var yRatio = meshHeight / subDHeight;
            var zRatio = meshDepth / subDDepth;
            return Transform.Scale(scalePlane, xRatio, yRatio, zRatio);
        }
    }
}
