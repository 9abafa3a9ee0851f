/*
 * Asks for a box with X, Y and Z point counts and adds an ordered point cloud filling it,
 * remembering the counts in command settings.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
    public class PointGridCommand : Command
    {
        int m_num_x = 10;
        int m_num_y = 10;
        int m_num_z = 1;
        public override string EnglishName => LOC.COMMANDNAME("PointGrid");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Stored counts are read with minimums of 2, 2 and 1, matching the minimums passed to
            // GetBoxWithCounts; the fields supply the fallback values.
            m_num_x = Settings.GetInteger("XCount", m_num_x, 2, int.MaxValue);
            m_num_y = Settings.GetInteger("YCount", m_num_y, 2, int.MaxValue);
            m_num_z = Settings.GetInteger("ZCount", m_num_z, 1, int.MaxValue);

            Result rc = Rhino.Input.RhinoGet.GetBoxWithCounts(2, ref m_num_x, 2, ref m_num_y, 1, ref m_num_z, out Point3d[] corners);
            if (rc == Result.Success)
            {
                // An empty id means the cloud wasn't added, so the command fails and the counts
                // aren't saved.
                if (System.Guid.Empty == doc.Objects.AddOrderedPointCloud(m_num_x, m_num_y, m_num_z, corners))
                    return Result.Failure;

                doc.Views.Redraw();
                Settings.SetInteger("XCount", m_num_x);
                Settings.SetInteger("YCount", m_num_y);
                Settings.SetInteger("ZCount", m_num_z);
            }
            return rc;
        }
    }
}
