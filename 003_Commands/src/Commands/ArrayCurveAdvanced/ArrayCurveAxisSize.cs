/*
 * Holds a start, mid and end value that each start at 1, along with mid and end flags that start
 * false.
 */
namespace Commands.Commands.ArrayCurveAdvanced
{
    public class ArrayCurveAxisSize
    {
        public double Start { get; set; } = 1d;
        public double Mid { get; set; } = 1d;
        public double End { get; set; } = 1d;
        public bool MidEnabled { get; set; } 
        public bool EndEnabled { get; set; } 
    }
}
