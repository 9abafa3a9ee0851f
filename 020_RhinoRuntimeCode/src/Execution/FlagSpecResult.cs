/*
 * Holds parsed context flag options and whether any were specified. The shared NotSpecified
 * instance carries empty options and reports false.
 */
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution;

public sealed class FlagSpecResult : CodeSpecifierResult
{
    public static FlagSpecResult NotSpecified { get; } = new(false, new());
    public bool IsSpecifyingFlags => m_specified;

    public ContextOptions SetFlags { get; }

    public FlagSpecResult(bool found, ContextOptions flags) : base(found)
    {
        SetFlags = flags;
    }
}
