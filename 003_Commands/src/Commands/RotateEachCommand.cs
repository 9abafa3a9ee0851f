/*
 * Supplies the rotation settings and transform that the WorkOnEachCommand base reads to rotate
 * each selected object, and leaves selection and input handling to that base. The overrides
 * provide prompts, option names, three axis vectors, the defaults (Z axis, base 0, maximum 360,
 * slider from -360 to 360) and CreateTransform, which turns an angle and per-axis intensities into
 * a rotation. RunCommand only passes control to the base.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.Hidden)]
    public class RotateEachCommand : WorkOnEachCommand
    {
        public RotateEachCommand()
        {
            Instance = this;
        }

        ///<summary>The only instance of the RotateEachCommand command.</summary>
        public static RotateEachCommand Instance
        {
            get; private set;
        }

        public override string EnglishName => LOC.COMMANDNAME("TestRotateEach");

        protected override string SelectGeometryPrompt => Localization.LocalizeString("Select geometry to rotate", 4071);

        protected override string FirstFactorPrompt => Localization.LocalizeString("First angle in degrees. Press Enter when done", 4072);

        protected override string SecondFactorPrompt => Localization.LocalizeString("Second angle in degrees. Press Enter when done", 4073);

        protected override LocalizeStringPair FactorOptionName => Localization.LocalizeCommandOptionName("Angle", 4075);

        protected override LocalizeStringPair AxesOptionName => Localization.LocalizeCommandOptionName("Axis", 4076);

        protected override LocalizeStringPair[] AxesOptionNames => new LocalizeStringPair[]{
                Localization.LocalizeCommandOptionValue("XAxis", 4079),
                Localization.LocalizeCommandOptionValue("YAxis", 4080),
                Localization.LocalizeCommandOptionValue("ZAxis", 4081)
            };

        /// <summary>
        /// Kept in the same order as AxesOptionNames, so option index i picks vector i. The default
        /// index 2 selects the Z vector.
        /// </summary>
        private static readonly Vector3d[] g_rotationAxes = {
                new Vector3d(1,0,0),
                new Vector3d(0,1,0),
                new Vector3d(0,0,1)
                };

        protected override Vector3d[] AxesOptionVectors => g_rotationAxes;

        protected override int DefaultAxesOptionIndex => 2;

        protected override double DefaultBase => 0;

        protected override double DefaultMax => 360;

        protected override Interval? DefaultSliderRange => new Interval(-360, 360);

        /// <summary>
        /// The coefficient is an angle in degrees and is converted to radians. Each nonzero
        /// intensity component scales that angle about the matching plane axis, through the plane
        /// origin. For example, coefficient 90 with intensities (0,0,1) gives a single 90° turn
        /// about the plane's Z axis.
        /// </summary>
        protected override Transform CreateTransform(Vector3d intensities, Plane source_plane, double coefficient)
        {
            double rad = RhinoMath.ToRadians(coefficient);

            Transform xform = Transform.Identity;
            // The rotations are composed Z, then Y, then X. Rotations do not commute, so
            // reordering these blocks changes the result whenever more than one component is
            // nonzero. A zero component adds no factor.
            if (intensities.Z != 0)
                xform *= Transform.Rotation(rad * intensities.Z, source_plane.ZAxis, source_plane.Origin);
            if (intensities.Y != 0)
                xform *= Transform.Rotation(rad * intensities.Y, source_plane.YAxis, source_plane.Origin);
            if (intensities.X != 0)
                xform *= Transform.Rotation(rad * intensities.X, source_plane.XAxis, source_plane.Origin);
            return xform;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            return base.RunCommand(doc, mode);
        }
    }
}
