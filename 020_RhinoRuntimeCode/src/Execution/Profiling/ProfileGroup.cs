/*
 * A run group that finishes by ending profiling on its code. The context overload casts to
 * ProfileContext, which throws InvalidCastException for any other kind of run context.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
  public class ProfileGroup : RunGroup
  {
    public ProfileGroup(Code code) : base(code)
    {
    }

    public ProfileGroup(Code code, ProfileContext context) : base(code, context)
    {
    }

    protected override void End(RunContext context)
    {
      Code.EndProfile((ProfileContext)context);
    }

    protected override void End()
    {
      Code.EndProfile();
    }
  }
}
