using Rhino.Runtime.Code.Languages;

namespace RhinoCodePlatform.GH
{
  /// <summary>
  /// Language specs of Grasshopper definitions used as scripts.
  /// </summary>
  public static class ScriptSpecs
  {
    /// <summary>Any version of a Grasshopper definition.</summary>
    public static LanguageSpec Grasshopper { get; } = new LanguageSpec("*.*.grasshopper");

    /// <summary>A Grasshopper 1 definition.</summary>
    public static LanguageSpec Grasshopper1 { get; } = new LanguageSpec("*.*.grasshopper", "1.*.*");
  }
}
