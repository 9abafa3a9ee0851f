/*
 * Lifecycle stages of a platform, from loading to unloaded.
 */
namespace Rhino.Runtime.Code.Platform
{
    public enum PlatformStatus
    {
        Loading,
        Loaded,
        Idle,
        Unloading,
        Unloaded
    }
}
