/*
 * A run context whose build kind is set to Profile by every constructor. The first three
 * constructors pass BuildKind.Profile straight to the base, while the three copying ones take
 * their state from a run context, build context or build options and then overwrite the kind.
 */
namespace Rhino.Runtime.Code.Execution.Profiling
{
  public class ProfileContext : RunContext
  {
    public ProfileContext(bool defaultOutputStream = false, bool defaultErrorStream = false) : base(BuildKind.Profile, defaultOutputStream, defaultErrorStream)
    {
    }

    public ProfileContext(string name, bool defaultOutputStream = false, bool defaultErrorStream = false) : base(BuildKind.Profile, name, defaultOutputStream, defaultErrorStream)
    {
    }

    public ProfileContext(ContextIdentity contextId, bool defaultOutputStream = false, bool defaultErrorStream = false) : base(BuildKind.Profile, contextId, defaultOutputStream, defaultErrorStream)
    {
    }

    public ProfileContext(RunContext context) : base(context)
    {
      // This is assigned after the base copy, so a Debug or Release kind copied from the source is
      // replaced.
      BuildKind = BuildKind.Profile;
    }

    public ProfileContext(BuildContext context) : base(context)
    {
      BuildKind = BuildKind.Profile;
    }

    public ProfileContext(BuildOptions options) : base(options)
    {
      BuildKind = BuildKind.Profile;
    }
  }
}
