/*
 * Prompts for a rectangle with X and Y face counts and a corners option, builds a planar mesh over
 * it, converts that to a SubD and adds it to the document. The counts and option are saved only
 * after a successful add.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands
{
    public class SubDPlane : Command
    {
        public override string EnglishName => LOC.COMMANDNAME(nameof(SubDPlane));

        ///<returns>command result</returns>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Left null for GetRectangleWithCounts to fill with the four corners.
            Point3d[] rectangle3d = null;

            int count0 = Settings.GetInteger("XCount", 2, 1, int.MaxValue);
            int count1 = Settings.GetInteger("YCount", 2, 1, int.MaxValue);
            bool corners = Settings.GetBool("SubDCorners", false);

            Result rc = RhinoGet.GetRectangleWithCounts(
              1,
              ref count0,
              1,
              ref count1,
              ref corners,
              ref rectangle3d
              );

            if (rc == Result.Success)
            {                

                // The plane's origin is corner 0, with its X direction toward corner 1 and its Y
                // direction toward corner 3. Corner 2 is diagonal to corner 0.
                Plane plane = new Plane(rectangle3d[0], rectangle3d[1], rectangle3d[3]);
                // Corner 0 is the origin, so its parameters are near (0,0). Corner 2 gives the far
                // extents, and together they form the mesh intervals.
                plane.ClosestParameter(rectangle3d[0], out double minX, out double minY);
                plane.ClosestParameter(rectangle3d[2], out double maxX, out double maxY);
                Interval iX = new Interval(minX, maxX);
                Interval iY = new Interval(minY, maxY);

                using (SubDCreationOptions options = new SubDCreationOptions())
                {                    
                    using (Mesh mesh = Mesh.CreateFromPlane(plane, iX, iY, count0, count1))
                    {
                        // With corners on, mesh corners are tested as convex SubD corners so the
                        // result keeps sharp corners there.
                        if (corners)
                            options.ConvexCornerTest = SubDCreationOptions.ConvexCornerOption.AtMeshCorner;
                        using (SubD subD = SubD.CreateFromMesh(mesh,options))
                        {
                            if (System.Guid.Empty == doc.Objects.AddSubD(subD))
                                return Result.Failure;
                        }
                    }                    
                }
                doc.Views.Redraw();

                Settings.SetInteger("XCount", count0);
                Settings.SetInteger("YCount", count1);
                Settings.SetBool("SubDCorners", corners);
            }
            return rc;
        }
    }
}
