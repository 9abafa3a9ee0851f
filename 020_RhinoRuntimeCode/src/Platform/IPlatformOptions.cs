/*
 * Platform settings, here only whether the platform may access the internet.
 */
namespace Rhino.Runtime.Code.Platform;

public interface IPlatformOptions
{
    bool CanAccessInternet { get; }
}
