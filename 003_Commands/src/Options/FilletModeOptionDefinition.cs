namespace Commands.Options
{
  /// <summary>
  /// The values of the fillet commands' blend options, as stored in the commands' integer settings:
  /// the blend type (0 arc, 1 deformable, 2 G2 blend) and the blend degree.
  /// </summary>
  public static class FilletModeOptionDefinition
  {
    public static class BlendType
    {
      public const int CircularArc = 0;
      public const int Polynomial = 1;
      public const int G2Quintic = 2;
    }

    public static class BlendDegree
    {
      public const int Cubic = 3;
      public const int Quartic = 4;
      public const int Quintic = 5;
    }
  }
}
