namespace Commands.Commands.SurfaceFillets
{
  /// <summary>
  /// The slots the surface fillet commands share in their history records; each command keeps its
  /// own values from slot 101 up.
  /// </summary>
  static class FilletHistoryData
  {
    internal enum Item
    {
      Face0 = 1,
      Face1,
      Trim,
      Extend,
      BlendType,
      BlendDegree,
      RailDegree,
      InnerSlider,
      TanSlider,
      CreationOrderIds,
      ContinueAcrossFaces
    }
  }
}
