/*
 * Carries a ModelContentChangedEvent inside EventArgs so handlers of a standard .NET event receive
 * the model change; the property stays settable after construction.
 */
using System;
using Ed.Core.Json2DotnetTypes;

namespace Ed.Eto
{
    internal class ModelContentChangedEventArgs : EventArgs
    {
        public ModelContentChangedEvent ModelContentChangedEvent { get; set; }
        
        public ModelContentChangedEventArgs(ModelContentChangedEvent modelContentChangedEvent)
        {
            ModelContentChangedEvent = modelContentChangedEvent;
        }
    }
}
