/*
 * Event data for a progress change, carrying the state that was replaced rather than the new one.
 */
using System;

namespace Rhino.Runtime.Code
{
    public sealed class ProgressChangedEventArgs : EventArgs
    {
        public IProgressState PreviousState { get; }

        public ProgressChangedEventArgs(IProgressState prevStatus)
        {
            PreviousState = prevStatus;
        }
    }
}
