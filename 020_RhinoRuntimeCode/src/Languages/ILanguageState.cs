/*
 * Defines the progress and message that a language reports, with fixed states for ready and
 * errored, which both report progress 1. It also defines a wait state that pauses until Continue
 * is called, and a responder that answers yes/no and choice questions asynchronously.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Languages
{

    public interface ILanguageState
    {
        float Progress { get; }
        string Message { get; }
    }

    public class LanguageState : ILanguageState
    {
        public string Message { get; }
        /// <summary>
        /// The default of 1 is always overwritten by the constructor.
        /// </summary>
        public float Progress { get; } = 1;
        public LanguageState(float progress, string message)
        {
            Progress = progress;
            // Null becomes empty, so Message is never null.
            Message = message ?? string.Empty;
        }
    }

    public class LanguageReadyState : LanguageState
    {
        public LanguageReadyState(string message) : base(1f, message) { }
    }

    public class LanguageErroredState : LanguageState
    {
        /// <summary>
        /// A HashSet, so adding an equal diagnostic twice keeps one copy.
        /// </summary>
        public ICollection<Diagnostics.Diagnostic> Diagnostics { get; } = new HashSet<Diagnostics.Diagnostic>();

        public LanguageErroredState(string message) : base(1f, message) { }
    }

    public interface ILanguageWaitState : ILanguageState
    {
        bool IsWaiting { get; }
        void Wait();
        void Continue();
    }

    public interface ILanguageWaitStateResponder
    {
        Task<bool> AskYesNoQuestionAsync(WaitYesNo yesNoState);
        Task<int> AskChoiceQuestionAsync(WaitChoice choiceState);
    }
}
