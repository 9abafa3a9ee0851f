/*
 * Wait state that holds a result and passes it to a lock. Result starts at DefaultResult. Continue
 * stores the chosen value before releasing the lock, so a released waiter reads the new Result.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class LanguageWaitState<TResult> : LanguageState, ILanguageWaitState
    {
        private readonly LanguageWaitStateLock<TResult> _lock;
        public TResult DefaultResult { get; private set; }
        public TResult Result { get; private set; }

        public bool IsWaiting => _lock.IsWaiting;

        public LanguageWaitState(LanguageWaitStateLock<TResult> stateLock, float progress, string message, TResult defaultResult)
            : base (progress, message)
        {
            _lock = stateLock;
            // The lock is assigned before this check, so a null still throws before the state is
            // usable.
            if (_lock == null)
                throw new ArgumentNullException(nameof(stateLock));

            DefaultResult = defaultResult;
            Result = DefaultResult;
        }

        public void Wait() => _lock.Wait();

        /// <summary>
        /// Resumes with DefaultResult, as if no choice was made.
        /// </summary>
        public void Continue() => Continue(DefaultResult);
        public void Continue(TResult result)
        {
            Result = result;
            _lock.Continue(Result);
        }
    }
}
