/*
 * Marker types for the kind of binary a source produces: native code, or a common-language binary
 * that may be tied to a target runtime.
 */
namespace Rhino.Runtime.Code.Execution
{
  public abstract class SourceBinaryKind
  {
    protected SourceBinaryKind() { }
  }

  public class SourceNativeBinary : SourceBinaryKind
  {
    public static SourceNativeBinary Any { get; } = new SourceNativeBinary();

    public SourceNativeBinary() : base() { }
  }

  public class SourceCommonLanguageBinary : SourceBinaryKind
  {
    public static SourceCommonLanguageBinary Any { get; } = new SourceCommonLanguageBinary();

    public TargetRuntime TargetRuntime
    {
      get;
    }

    /// <summary>
    /// Captures the runtime the host currently targets, unlike Any, which leaves TargetRuntime at
    /// its default.
    /// </summary>
    public static SourceCommonLanguageBinary Current()
    {
      return new SourceCommonLanguageBinary(RhinoCode.TargetRuntime);
    }

    public SourceCommonLanguageBinary() { }

    public SourceCommonLanguageBinary(TargetRuntime runtime)
    {
      TargetRuntime = runtime;
    }
  }
}
