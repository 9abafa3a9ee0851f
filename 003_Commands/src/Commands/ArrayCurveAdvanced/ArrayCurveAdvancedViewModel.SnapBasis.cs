namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel
    {
        /// <summary>
        /// The raw extents of the source on the three axes and the tolerance that SnapSizes keeps
        /// the sizes' proportions to.
        /// </summary>
        private struct SnapBasis
        {
            public double raw_x;
            public double raw_y;
            public double raw_z;
            public double tol;
        }

        /// <summary>
        /// Keeps the proportions of the raw extents in the three sizes (see SnapSizes).
        /// </summary>
        private static void BroadcastScale(ref double sizeX, ref double sizeY, ref double sizeZ,
            double rawX, double rawY, double rawZ, double tol)
        {
            var basis = new SnapBasis { raw_x = rawX, raw_y = rawY, raw_z = rawZ, tol = tol };
            SnapSizes(ref sizeX, ref sizeY, ref sizeZ, ref basis);
        }
    }
}
