/*
 * Progress status of the platform, whose StatusChanged event passes the platform and its progress
 * arguments.
 */
using System.ComponentModel;

namespace Rhino.Runtime.Code.Platform;

    public delegate void PlatformStatusEventHandler(IPlatform platform, ProgressChangedEventArgs args);

    public interface IPlatformStatus :
        IProgressStatus
    {
        event PlatformStatusEventHandler? StatusChanged;
    }
