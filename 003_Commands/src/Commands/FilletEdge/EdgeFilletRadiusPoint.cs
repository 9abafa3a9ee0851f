/*
 * Pairs a parameter with a radius and a visibility flag.
 */
namespace Commands.Commands.FilletEdge
{
    internal struct EdgeFilletRadiusPoint
    {
        public double Parameter { get; set; }
        public double Radius { get; set; }
        public bool Visible { get; set; }
    }
}
