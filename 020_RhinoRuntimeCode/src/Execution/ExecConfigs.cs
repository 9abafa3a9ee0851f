namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// What an executor needs to run a code once: the run context and whether to trace it.
  /// </summary>
  public class ExecConfigs
  {
    public ExecConfigs(RunContext context) => Context = context;

    public RunContext Context { get; }
    public bool Trace => Context is not null && BuildKind.Standard < Context.BuildKind;
  }
}
