namespace IOComponents.Rhinoceros.Drafting
{
  /// <summary>
  /// Which objects a clipping plane clips: all, only those on its participation lists, or all but
  /// those.
  /// </summary>
  enum ClippingFilter
  {
    All = 0,
    IncludeSelected = 1,
    ExcludeSelected = 2,
  }
}
