namespace RhinoCodePlatform.Projects.UI
{
  /// <summary>
  /// The project's messages in the host's language.
  /// </summary>
  public static class Localization
  {
    public static string LocalizeString(string english, int contextId)
      => Rhino.UI.Localization.LocalizeString(english, typeof(Localization).Assembly, contextId);
  }
}
