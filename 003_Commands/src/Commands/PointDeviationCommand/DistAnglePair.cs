namespace Commands.Commands.PointDeviationCommand
{
  /// <summary>
  /// The distance from a point to its object and the angle value that goes with it: for curves the
  /// sine between the offset and the tangent, for surfaces the absolute cosine between the offset
  /// and the normal.
  /// </summary>
  internal class DistAnglePair
  {
    public double Dist;
    public double Angle;
  }
}
