using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Text;
using System.Linq;

namespace Rhino.Runtime.Code.Execution;

public sealed class PlatformSpecResult : CodeSpecifierResult
{
    /// <summary>
    /// Without a platform line, the code accepts any platform.
    /// </summary>
    public static PlatformSpecResult NotSpecified { get; } = new(false, PlatformSpec.Any);
    
    /// <summary>
    /// Found but with a null spec, so IsValid reports false for an unparsable platform line.
    /// </summary>
    public static PlatformSpecResult Invalid { get; } = new(true, null);

    readonly PlatformSpec _spec;

    PlatformSpecResult(bool found, PlatformSpec platformSpec) : base(found)
    {
        _spec = platformSpec;
    }

    public PlatformSpecResult(bool found, PlatformSpec platformSpec , ICode code) : base(found, code)
    {
        _spec = platformSpec;
    }

    /// <summary>
    /// Provides the required platform info if platformspec is specified
    /// </summary>
    public bool IsValid
    {
        get
        {
            if (!m_specified)
            {
                // if not specified, the code it valid for any platform
                return true;
            }

            // will be null if the text spec is invalid
            return _spec is not null
                   && RhinoCode.Platforms.WherePasses(_spec).Any();
        }
    }

    /// <summary>
    /// Tries to get a platform based on the platformspec
    /// </summary>
    /// <param name="platform"></param>
    /// <returns></returns>
    public bool GetPlatform(out IPlatform platform)
    {
        platform = null;
        // An unspecified spec falls back to Any; the first passing platform in RhinoCode.Platforms
        // order is picked.
        var theSpec = m_specified ? _spec : PlatformSpec.Any;
        // find the most appropriate platform
        if ( RhinoCode.Platforms.WherePasses( theSpec ).FirstOrDefault() is {} found )
        {
            platform = found;
            return true;
        }
        return false;
    }
}
