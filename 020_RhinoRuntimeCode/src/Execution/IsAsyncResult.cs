/*
 * Records whether a script declared itself async. IsAsyncOrDefault returns the declared value only
 * when a directive was found, and the caller's default otherwise, as for NotSpecified.
 */
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// The result
/// </summary>
public sealed class IsAsyncResult : CodeSpecifierResult
{
    public static IsAsyncResult NotSpecified { get; } = new IsAsyncResult();
    private readonly bool _isAsync;

    private IsAsyncResult() : base(false)
    {
        _isAsync = false;
    }

    public IsAsyncResult(bool found, bool isAsync, ICode code) : base(found, code)
    {
        _isAsync = isAsync;
    }

    public bool IsAsyncOrDefault(bool defaultValue = false)
    {
        if (!m_specified)
        {
            return defaultValue;
        }

        return _isAsync;
    }
}
