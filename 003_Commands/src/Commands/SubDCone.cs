/*
 * Gets a cone and face counts from the user, meshes the cone, converts the mesh to a SubD and adds
 * it to the document. Radius, diameter mode, angles, height, cap and counts are read from command
 * settings, corrected if out of range, and written back only after a successful add.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

//C# .NET SDK example showing how to create a simple command that gets
//a cone from the user and adds it to the document.

namespace Commands.Commands
{
    public class SubDCone : Command
    {
        /// <summary>
        /// The cone constraint is kept in this field, not in settings, so it lasts only as long as
        /// this command instance.
        /// </summary>
        ConeConstraint m_dir = ConeConstraint.Vertical;

        public SubDCone() { }

        public override string EnglishName => LOC.COMMANDNAME(nameof(SubDCone));

        ///<returns>command result</returns>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            double default_radius = Settings.GetDouble("DefaultRadius", 0.0);
            bool diameter = Settings.GetBool("DiameterMode", false);
            double base_angle = Settings.GetDouble("BaseAngle", 60.0);
            double apex_angle = Settings.GetDouble("ApexAngle", 60.0);
            double height = Settings.GetDouble("Height", 10.0);
            bool cap = Settings.GetBool("Cap", true);
            int count0 = Settings.GetInteger("VerticalFaces", 4);
            int count1 = Settings.GetInteger("AroundFaces", 8);
            int count2 = Settings.GetInteger("CapStyle", 3);

            // Corrects stored values: a negative radius becomes 0, and an angle outside -90 to 90
            // falls back to 60.
            if (default_radius < 0.0)
                default_radius = 0.0;
            if (base_angle < -90.0 || base_angle > 90.0)
                base_angle = 60.0;
            if (apex_angle < -90.0 || apex_angle > 90.0)
                apex_angle = 60.0;

            GetCone gc = new GetCone();
            gc.ConeConstraint = m_dir;
            gc.DefaultSize = default_radius;
            gc.InDiameterMode = diameter;
            gc.BaseAngleDegrees = base_angle;
            gc.ApexAngleDegrees = apex_angle;
            gc.Cap = cap;
            gc.Height = height;
            // At least 1 face vertically and 3 around, the fewest that close a ring.
            gc.VerticalDirectionMinimumCount = 1;
            gc.AroundDirectionMinimumCount = 3;

            // Only scripted runs may type an angle directly.
            if (mode == RunMode.Scripted) 
                gc.AllowInputAngle = true;

            // The three counts are updated by reference with the user's choices. A result other
            // than Success ends the command as Cancel.
            var rc = gc.GetMesh(ref count0/*vertical*/, ref count1/*around*/, ref count2/*cap style*/, out Cone cone);
            if (rc != Result.Success)
                return Result.Cancel;

            // A cap style of 4 asks CreateFromCone for quad caps; any other value does not.
            using (Mesh mesh = Mesh.CreateFromCone(cone, count0, count1, gc.Cap, 4 == count2))
            {
                using (SubD subD = SubD.CreateFromMesh(mesh))
                {
                    ObjectAttributes attr = doc.CreateDefaultAttributes();
                    if (System.Guid.Empty == doc.Objects.AddSubD(subD, attr))
                        return Result.Failure;
                }
            }
            doc.Views.Redraw();

            // Reached only after a successful add, so a cancelled or failed run leaves the earlier
            // settings in place.
            m_dir = gc.ConeConstraint; // save the current setting
            Settings.SetDouble("DefaultRadius", gc.DefaultSize);
            Settings.SetBool("DiameterMode", gc.InDiameterMode);
            Settings.SetDouble("BaseAngle", gc.BaseAngleDegrees);
            Settings.SetDouble("ApexAngle", gc.ApexAngleDegrees);
            Settings.SetDouble("Height", gc.Height);
            Settings.SetBool("Cap", gc.Cap);
            Settings.SetInteger("VerticalFaces", count0);
            Settings.SetInteger("AroundFaces", count1);
            Settings.SetInteger("CapStyle", count2);

            return rc;
        }
    }
}
