/*
 * Exposes the base profile scope in this namespace, passing code, name or context and invoke
 * straight through.
 */
namespace Rhino.Runtime.Code.Execution.Profiling;

public sealed class ProfileScope
: Rhino.Runtime.Code.ProfileScope
{
    public ProfileScope(Code code, string name, bool invoke = false)
    : base(code, name, invoke)
    {
    }

    public ProfileScope(Code code, ProfileContext context, bool invoke = false)
    : base(code, context, invoke)
    {
    }
}
