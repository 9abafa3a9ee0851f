/*
 * Holds the chamfer-specific state for a surface fillet form: two radii plus a callback that
 * reports whether the chamfer is ready, on top of the shared fillet settings passed to the base
 * class. The radius setters couple the two values according to linkStatus, so changing one radius
 * can also rewrite the other. After any accepted change they call RaiseUpdateNeeded.
 */
namespace Commands.Commands.SurfaceFillets
{
    class ChamferSrfViewModel : SurfaceFilletViewModel
    {
        private double _radius0;
        private double _radius1;

        private ChamferInitializedCheckFunction _chamferInitializedCheckFunction;

        /// <summary>
        /// Starts as Free, in which case each radius setter changes only its own value.
        /// </summary>
        public LinkStatus linkStatus { get; set; } = LinkStatus.Free;
        public ChamferSrfViewModel(double radius0,
                                   double radius1,
                                   double innerSlider,
                                   double tanSlider,
                                   int nBlendType,
                                   int nDegree,
                                   int nRailDegree,
                                   bool bTrim,
                                   bool bJoin,
                                   bool bExtend,
                                   bool bContinueAcrossFaces,
                                   bool bZebra,
                                   ChamferInitializedCheckFunction chamferInitializedCheckFunction)
            : base (innerSlider, tanSlider, nBlendType, nDegree, nRailDegree, bTrim, bJoin, bExtend, bContinueAcrossFaces, bZebra)
        {
            _radius0 = radius0;
            _radius1 = radius1;
            _chamferInitializedCheckFunction = chamferInitializedCheckFunction;
        }

        public double Radius0
        {
            get => _radius0;
            set
            {
                // The ratio is taken before the new value is stored so the old proportion is kept;
                // with radii 2 and 3 the ratio is 1.5, and setting Radius0 to 4 in Linked mode
                // makes Radius1 6. A zero or negative Radius0 gives ratio 1, which avoids dividing
                // by zero.
                double radiusRelation = _radius0 > 0 ? _radius1 / _radius0 : 1;

                // When SetProperty returns false, the setter stops: the other radius is left as is
                // and no update is raised.
                if (!SetProperty(value, ref _radius0, "Radius0"))
                    return;
                if (linkStatus == LinkStatus.Equal)
                    SetProperty(value, ref _radius1, "Radius1");
                if (linkStatus == LinkStatus.Linked)
                    SetProperty(value * radiusRelation, ref _radius1, "Radius1");
                RaiseUpdateNeeded();
            }
        }

        public double Radius1
        {
            get => _radius1;
            set
            {
                // Mirror of the Radius0 ratio: with radii 2 and 4 the ratio is 0.5, so setting
                // Radius1 to 8 while Linked makes Radius0 4.
                double radiusRelation = _radius1 > 0 ? _radius0 / _radius1 : 1;

                if (!SetProperty(value, ref _radius1, "Radius1"))
                    return;
                if (linkStatus == LinkStatus.Linked)
                    SetProperty(value * radiusRelation, ref _radius0, "Radius0");
                RaiseUpdateNeeded();
            }
        }

        /// <summary>
        /// Each read calls the callback supplied to the constructor; nothing is cached.
        /// </summary>
        public bool ChamferIsInitialized => _chamferInitializedCheckFunction.Invoke();

        internal delegate bool ChamferInitializedCheckFunction();

        internal enum LinkStatus
        {
            Equal,
            Linked,
            Free

        }


    }
}
