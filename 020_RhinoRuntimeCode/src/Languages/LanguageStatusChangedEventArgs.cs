/*
 * Event data carrying the state a language had before a status change, plus the handler delegate
 * shape.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
    public sealed class LanguageStatusChangedEventArgs : EventArgs
    {
        public ILanguageState PreviousState { get; }

        public LanguageStatusChangedEventArgs(ILanguageState prevStatus)
        {
            PreviousState = prevStatus;
        }
    }

    public delegate void LanguageStatusEventHandler<TEventArgs>(ILanguage language, TEventArgs args)
        where TEventArgs : EventArgs;
}
