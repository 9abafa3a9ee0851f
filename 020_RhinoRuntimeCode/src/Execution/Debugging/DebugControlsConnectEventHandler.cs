/*
 * Delegate type for handlers that receive a Guid id together with an IDebugControls instance.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    public delegate void DebugControlsConnectEventHandler(Guid id, IDebugControls controls);
}
