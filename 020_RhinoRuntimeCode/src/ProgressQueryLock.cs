/*
 * Pauses a progress query until an answer arrives, with two ways to do it. The delegate variant
 * never blocks: Wait only raises IsWaiting, and Continue clears it and passes the choice to the
 * stored callback. The manual-reset variant blocks the calling thread in Wait until another thread
 * calls Continue.
 */
using System;
using System.Threading;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// The execution lock of a ProgressQuery.
  /// </summary>
  public abstract class ProgressQueryLock<TChoice> where TChoice : IProgressQueryChoice
  {
    public bool IsWaiting { get; protected set; }

    protected ProgressQueryLock() { }

    public abstract void Wait();

    public abstract void Continue(TChoice choice);
  }

  public class ProgressQueryLockWithDelegate<TChoice> : ProgressQueryLock<TChoice> where TChoice : IProgressQueryChoice
  {
    protected readonly Action<TChoice> m_callback;

    public ProgressQueryLockWithDelegate(Action<TChoice> onContinueAction)
    {
      m_callback = onContinueAction;
    }

    public override void Wait()
    {
      IsWaiting = true;
    }

    public override void Continue(TChoice choice)
    {
      IsWaiting = false;
      m_callback(choice);
    }
  }

  /// <summary>
  /// Manual reset event lock implementation of <see cref="ProgressQueryLock{TChoice}"/>.
  /// </summary>
  public class ProgressQueryLockWithManualReset<TChoice> : ProgressQueryLock<TChoice> where TChoice : IProgressQueryChoice
  {
    protected readonly ManualResetEvent m_lock = new ManualResetEvent(false);

    public override void Wait()
    {
      IsWaiting = true;
      // Blocks until Continue signals the event; because nothing here resets it, any Wait after
      // the first Continue returns at once.
      m_lock.WaitOne();
    }

    public override void Continue(TChoice result)
    {
      IsWaiting = false;
      // The choice is not stored here; the owning query keeps it before calling Continue.
      m_lock.Set();
    }
  }
}
