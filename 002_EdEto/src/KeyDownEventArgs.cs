/*
 * Wraps a KeyboardEvent in EventArgs so it can be passed through a standard .NET event.
 */
using System;
using Ed.Core.Json2DotnetTypes;

namespace Ed.Eto
{
    internal class KeyDownEventArgs : EventArgs
    {
        public KeyboardEvent KeyboardEvent { get; set; }
        
        public KeyDownEventArgs(KeyboardEvent keyboardEvent)
        {
            KeyboardEvent = keyboardEvent;
        }
    }
}
