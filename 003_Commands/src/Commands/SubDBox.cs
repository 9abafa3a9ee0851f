/*
 * Prompts for a box with face counts in X, Y and Z, builds a mesh box from them, converts it to a
 * SubD and adds it to the document. The counts are remembered in command settings only when adding
 * succeeds.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands
{
    public class SubDBox : Command
    {
        public override string EnglishName => LOC.COMMANDNAME(nameof(SubDBox));

        ///<returns>command result</returns>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Stored counts are bounded to at least 1, with a default of 2.
            int count0 = Settings.GetInteger("XCount", 2, 1, int.MaxValue);
            int count1 = Settings.GetInteger("YCount", 2, 1, int.MaxValue);
            int count2 = Settings.GetInteger("ZCount", 2, 1, int.MaxValue);

            // Passes a minimum of 1 for each direction. The counts come back by reference with the
            // user's edits, and the corners are returned through corners.
            Result rc = RhinoGet.GetBoxWithCounts(
              1,
              ref count0,
              1,
              ref count1,
              1,
              ref count2,
              out Point3d[] corners
              );

            if (rc == Result.Success)
            {
                using (Mesh mesh = Mesh.CreateFromBox(corners, count0, count1, count2))
                {
                    using (SubD subD = SubD.CreateFromMesh(mesh))
                    {
                        ObjectAttributes attr = doc.CreateDefaultAttributes();
                        // An empty Guid means the add failed. The command then returns Failure
                        // before redrawing, so the counts are not saved.
                        if (System.Guid.Empty == doc.Objects.AddSubD(subD, attr))
                            return Result.Failure;
                    }
                }
                doc.Views.Redraw();

                Settings.SetInteger("XCount", count0);
                Settings.SetInteger("YCount", count1);
                Settings.SetInteger("ZCount", count2);
            }
            return rc;
        }
    }
}
