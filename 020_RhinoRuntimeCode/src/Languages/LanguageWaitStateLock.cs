/*
 * Two ways to pause a wait state. The manual-reset lock blocks the calling thread in Wait until
 * another thread calls Continue, and it ignores the result. The callback lock never blocks: Wait
 * only raises IsWaiting, and Continue clears it and hands the result to the callback.
 */
using System.Threading;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class LanguageWaitStateLock<TResult>
    {
        public bool IsWaiting { get; protected set; }
        public abstract void Wait();
        public abstract void Continue(TResult result);
    }
    public sealed class LanguageWaitStateLockWithManualReset<TResult> : LanguageWaitStateLock<TResult>
    {
        /// <summary>
        /// Starts unsignaled. It is never reset, so once Continue has run, later Wait calls return
        /// at once.
        /// </summary>
        private readonly ManualResetEvent _lock = new ManualResetEvent(false);
        public override void Wait()
        {
            IsWaiting = true;
            _lock.WaitOne();
        }
        public override void Continue(TResult result)
        {
            IsWaiting = false;
            _lock.Set();
        }
    }
    public sealed class LanguageWaitStateLockWithCallback<TResult> : LanguageWaitStateLock<TResult>
    {
        private readonly System.Action<TResult> _callback;

        public LanguageWaitStateLockWithCallback(System.Action<TResult> callback)
        {
            _callback = callback;
        }

        public override void Wait()
        {
            // Does not block, so the caller returns while the callback waits for Continue.
            IsWaiting = true;
        }
        public override void Continue(TResult result)
        {
            IsWaiting = false;
            _callback.Invoke(result);
        }
    }
}
