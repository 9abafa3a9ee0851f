using System;
using System.Linq;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Specifies from where the exception originated from.
    /// </summary>
    public enum PlatformErrorSource
    {
        /// <summary>
        /// Identifies where a platform error came from.
        /// </summary>
        EventHandler,
        Display,
    }
}
