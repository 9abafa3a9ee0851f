namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// The group of source transformers: those that run for every build, and those that add
  /// tracing to builds that trace (debug, profile).
  /// </summary>
  public enum SourceGroup
  {
    Build,
    Trace,
  }
}
