/*
 * Holds a point's position along with its projected screen location and hit box.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using Rhino;
using Rhino.Geometry;

namespace TheSwarm
{
    class SwarmGUIData
    {
        internal Point3d pos;
        internal Point3d map;
        internal Rectangle rec;

        internal void Remap(PointF origin, double radius)
        {
            map = new Point3d(
                origin.X + radius * pos.X,
                origin.Y + radius * pos.Y,
                0);
            // The box is a 24-pixel square centred on the floored map point, so map (100.7, 50.2)
            // gives a box starting at (88, 38).
            rec = new Rectangle(
                Convert.ToInt32(Math.Floor(map.X) - 24 * 0.5),
                Convert.ToInt32(Math.Floor(map.Y) - 24 * 0.5),
                24,
                24);
        }
    }
}
