/*
 * Gets a cylinder and face counts from the user and builds a SubD directly with
 * SubD.CreateFromCylinder. Radius, height, diameter mode, cap, both-sides and counts come from
 * command settings and are saved back only after the SubD is added.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

//C# .NET SDK example showing how to create a simple command that gets
//a cylinder from the user and adds it to the document.

namespace Commands.Commands
{
    public class SubDCylinder : Command
    {
        CylinderConstraint m_dir = CylinderConstraint.Vertical;

        public SubDCylinder() { }

        public override string EnglishName => LOC.COMMANDNAME(nameof(SubDCylinder));

        ///<returns>command result</returns>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            double default_radius = Settings.GetDouble("DefaultRadius", 1.0);
            double height = Settings.GetDouble("Height", 1.0);
            bool diameter = Settings.GetBool("DiameterMode", false);
            bool cap = Settings.GetBool("Cap", true);
            bool bothSides = Settings.GetBool("BothSides", false);
            int count0 = Settings.GetInteger("VerticalFaces", 4);
            int count1 = Settings.GetInteger("AroundFaces", 8);
            int count2 = Settings.GetInteger("CapStyle", 3);

            // A negative stored radius resets to the default of 1.
            if (default_radius < 0.0)
                default_radius = 1.0;

            GetCylinder gc = new GetCylinder();
            gc.CylinderConstraint = m_dir;
            gc.DefaultSize = default_radius;
            gc.InDiameterMode = diameter;
            gc.Cap = cap;
            gc.BothSidesOption = bothSides;
            gc.Height = height;
            gc.VerticalDirectionMinimumCount = 1;
            gc.AroundDirectionMinimumCount = 3;

            var rc = gc.GetMesh(ref count0/*vertical*/, ref count1/*around*/, ref count2/*cap style*/, out Cylinder cylinder);
            if (rc != Result.Success)
                return Result.Cancel;

            // Without a cap the end style is None. With a cap, style 4 gives quad ends and any
            // other value gives triangle ends.
            SubDEndCapStyle circleStyle = SubDEndCapStyle.None;
            if (gc.Cap)
                circleStyle = (count2 == 4) ? SubDEndCapStyle.Quads : SubDEndCapStyle.Triangles;

            // The around count goes first and the vertical count second, matching the
            // circumference and height face arguments. Open ends get creased edges and capped ends
            // get smooth ones. The radius is placed on the limit surface.
            using (SubD subD = SubD.CreateFromCylinder(cylinder, (uint)count1, (uint)count0, circleStyle, SubDEndCapStyle.None == circleStyle ? SubDEdgeTag.Crease : SubDEdgeTag.Smooth, SubDComponentLocation.Surface))
            {
                ObjectAttributes attr = doc.CreateDefaultAttributes();
                if (System.Guid.Empty == doc.Objects.AddSubD(subD, attr))
                    return Result.Failure;
            }

            doc.Views.Redraw();

            // Saved only after a successful add. The constraint stays in the field for this
            // instance's lifetime.
            m_dir = gc.CylinderConstraint; // save the current setting
            Settings.SetDouble("DefaultRadius", gc.DefaultSize);
            Settings.SetDouble("Height", gc.Height);
            Settings.SetBool("DiameterMode", gc.InDiameterMode);
            Settings.SetBool("Cap", gc.Cap);
            Settings.SetBool("BothSides", gc.BothSidesOption);
            Settings.SetInteger("VerticalFaces", count0);
            Settings.SetInteger("AroundFaces", count1);
            Settings.SetInteger("CapStyle", count2);

            return rc;
        }
    }
}
