/*
 * Builds a non-uniform scale for each object through the WorkOnEachCommand base, which handles
 * selection and input. Only the transform is specific to this class.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class ScaleEachCommand : WorkOnEachCommand
    {
        public ScaleEachCommand()
        {
            Instance = this;
        }

        ///<summary>The only instance of the ScaleEachCommand command.</summary>
        public static ScaleEachCommand Instance
        {
            get; private set;
        }

        public override string EnglishName => LOC.COMMANDNAME("ScaleEach");

        /// <summary>
        /// Each axis factor is the coefficient times that axis's intensity. An axis with zero
        /// intensity gets factor 1, so it stays unchanged instead of collapsing to zero. For
        /// example, coefficient 4 with intensities (1,0,0.5) scales by (4,1,2) about source_plane.
        /// </summary>
        protected override Transform CreateTransform(Vector3d intensities, Plane source_plane, double coefficient)
        {
            Vector3d v = new Vector3d(
                coefficient * intensities.X,
                coefficient * intensities.Y,
                coefficient * intensities.Z);

            if (intensities.X == 0)
                v.X = 1.0;

            if (intensities.Y == 0)
                v.Y = 1.0;

            if (intensities.Z == 0)
                v.Z = 1.0;

            return Transform.Scale(source_plane, v.X, v.Y, v.Z);
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            return base.RunCommand(doc, mode);
        }
    }
}
