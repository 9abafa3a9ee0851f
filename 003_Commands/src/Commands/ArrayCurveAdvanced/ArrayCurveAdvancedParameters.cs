/*
 * Gathers many named settings into one mutable object, including three per-axis size groups and
 * several enum modes. Members with no initializer start at zero, false or their enum's zero value.
 */
namespace Commands.Commands.ArrayCurveAdvanced
{
    public class ArrayCurveAdvancedParameters
    {
        /// <summary>
        /// X, Y and Z each start as a separate object, so changing one axis does not show in the
        /// others unless the same object is assigned to several of them.
        /// </summary>
        public ArrayCurveAxisSize X { get; set; } = new ArrayCurveAxisSize();
        public ArrayCurveAxisSize Y { get; set; } = new ArrayCurveAxisSize();
        public ArrayCurveAxisSize Z { get; set; } = new ArrayCurveAxisSize();
        public ArrayCurveHorizontalAlignmentMode HorizontalAlignment { get; set; } = ArrayCurveHorizontalAlignmentMode.Center;
        public bool CenterObjectsOnEnds { get; set; } = true;
        /// <summary>
        /// EndLocation starts at 1 while StartLocation starts at 0, so a new object holds the range
        /// 0 to 1 in these two values.
        /// </summary>
        public double EndLocation { get; set; } = 1d;
        public bool OrientFromBoundingBoxCenter { get; set; } = true;
        public bool RelaxSpacing  { get; set; } = true;
        /// <summary>
        /// Starts halfway between 0 and 1.
        /// </summary>
        public double MidPosition { get; set; } = 0.5;
        /// <summary>
        /// With no initializer, ObjectCount and Spacing are both 0 on a new object until they are
        /// set.
        /// </summary>
        public int ObjectCount { get; set; }
        public ArrayCurveSpanLengthMode SpanLengthMode { get; set; }
        public bool FlipOrientation { get; set; }
        public double NOffset { get; set; }
        public ArrayCurveOrientationMode OrientationMode { get; set; }
        public double PitchDegrees { get; set; }
        public double RollDegrees { get; set; }
        public double RotationDegrees { get; set; }
        public double Spacing { get; set; }
        public ArrayCurveSpacingMode SpacingMode { get; set; }
        public double StartLocation { get; set; }
        public bool SnapToKinks { get; set; } = true;
        public bool UseRotationSpacing { get; set; } = true;
        public double UOffset { get; set; }
        public double VOffset { get; set; }
        public ArrayCurveVerticalAlignmentMode VerticalAlignment { get; set; } = ArrayCurveVerticalAlignmentMode.Center;
        public bool OffsetsAsPercentage { get; set; }
        public ArrayCurveScaleMode ScaleMode { get; set; }
        /// <summary>
        /// Like the two alignment modes, this enum gets an explicit starting value; the other enum
        /// settings start at their zero value.
        /// </summary>
        public ArrayCurveKinkHandlingMode ArrayCurveKinkMode { get; set; } =  ArrayCurveKinkHandlingMode.SnapAndDistribute;
        public ArrayCurveStrictSpacingAxis StrictSpacingAxis { get; set; }
        public ArrayCurveDeformationMode FlowMode { get; set; }
    }
}
