namespace Commands.Commands.PointDeviationCommand
{
  /// <summary>
  /// The slots of the distance thresholds, from the good limit through the two limits that split
  /// the middle band in thirds and the bad limit to the ignore distance (0 to 4).
  /// </summary>
  enum Color3Rank
  {
    Low,
    Medium1,
    Medium2,
    High,
    Ignored
  }
}
