/*
 * Drives an interactive debugger: the runtime calls Trace for each execution frame, the frame goes
 * onto a per-thread event stack kept in DebugControlsData, and the thread's current NextStep
 * decides whether to pause there. A pause calls the subclass's Pause, which returns the user's
 * DebugAction. That action becomes the thread's next NextStep, a stop, or a disconnect. The public
 * Continue, Step and Stop methods act only while paused and hand the action to the subclass's
 * Proceed, optionally narrowing which execution contexts may pause next. One static semaphore
 * serializes all tracing and is held while paused.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    public abstract class DebugControls : IDebugControls, IExecTracer
    {
        #region locks

        /// <summary>
        /// Shared by every DebugControls instance, so frames from all debuggers and threads are
        /// processed one at a time. Every exit of Trace after Wait, including the ones that throw
        /// DebugStopException, releases it once.
        /// </summary>
        protected static readonly SemaphoreSlim s_traceLock = new SemaphoreSlim(1, 1);

        #endregion


        #region actions

        /// <summary>
        /// Adds to the context filter that CanPauseWith reads. DoPause has already cleared the
        /// filter, so after one ProceedWith call it holds just this context.
        /// </summary>
        private void ShouldPauseWith(ContextIdentity contextId)
        {
            m_contexts.Add(contextId);
        }

        /// <summary>
        /// Replaces the filter with the given contexts. An empty sequence leaves it empty, which
        /// CanPauseWith treats as allowing every context.
        /// </summary>
        private void ShouldPauseWith(IEnumerable<ContextIdentity> contexts)
        {
            m_contexts.Clear();
            foreach (ContextIdentity id in contexts)
            {
                m_contexts.Add(id);
            }
        }

        /// <summary>
        /// Handles a pause at the exception frame found when a frame returns with an exception. Any
        /// step action resumes by waiting for the next breakpoint rather than stepping by depth.
        /// </summary>
        private void DoPauseOnReturnedException(DebugThreadId tsid, ExecFrame frame)
        {
            DebugAction todo = DoPause(tsid, frame);

            switch (todo)
            {
                default:
                    break;

                case DebugAction.Continue:
                case DebugAction.StepOver:
                case DebugAction.StepIn:
                case DebugAction.StepOut:
                    // Tracing stays on only when some breakpoint is active, since breakpoint mode
                    // has nothing to stop on otherwise.
                    DoContinue(tsid, NextStep.PauseOnNextBreakpoint(), m_breakpoints.HasActive());
                    break;

                case DebugAction.Disconnect:
                    DoStop(DebugControlsState.Disconnected);
                    break;

                case DebugAction.Stop:
                    DoStop(DebugControlsState.Stopped);
                    // The throw skips the caller's release line, so the lock is released here
                    // before DebugStopException propagates out of Trace.
                    s_traceLock.Release();

                    throw new DebugStopException();
            }
        }

        /// <summary>
        /// Records the paused thread and head frame as the current thread and clears the context
        /// filter so the next ProceedWith can set a fresh one. It then raises Paused and asks the
        /// subclass for the user's action. Pause runs with the trace lock held.
        /// </summary>
        private DebugAction DoPause(DebugThreadId tsid, ExecFrame frame)
        {
            m_results.SetCurrentThread(tsid, frame);
            m_contexts.Clear();
            State = DebugControlsState.Paused;

            try
            {
                OnPaused();
                return Pause();
            }
            catch (Exception e)
            {
                // An exception from Pause is logged and turned into Disconnect, so the debugger
                // detaches instead of the error propagating out of Trace.
                RhinoCode.Logger.Error($"Error occured during debugger pause | {e}");
                return DebugAction.Disconnect;
            }
        }

        /// <summary>
        /// Stores the thread's next step for later Trace calls. canTrace lets a plain Continue
        /// switch tracing off when no breakpoint is active.
        /// </summary>
        private void DoContinue(DebugThreadId threadId, NextStep step, bool canTrace = true)
        {
            m_threadSteps[threadId] = step;
            State = DebugControlsState.Debugging;
            CanTrace = canTrace;
            
            OnContinued();
        }

        private void DoStepOver(DebugThreadId threadId, NextStep step)
        {
            DoSetNextStep(threadId, step);
            
            OnSteppedOver();
        }

        private void DoStepIn(DebugThreadId threadId, NextStep step)
        {
            DoSetNextStep(threadId, step);
            
            OnSteppedIn();
        }

        private void DoStepOut(DebugThreadId threadId, NextStep step)
        {
            DoSetNextStep(threadId, step);
            
            OnSteppedOut();
        }

        /// <summary>
        /// Shared by the three step actions. Stepping needs every frame, so CanTrace is forced on.
        /// </summary>
        private void DoSetNextStep(DebugThreadId threadId, NextStep step)
        {
            m_threadSteps[threadId] = step;
            State = DebugControlsState.Debugging;
            CanTrace = true;
        }

        /// <summary>
        /// Ends the session at most once. A requested state below Stopped is rejected, and a call
        /// made when the state is already at or beyond Stopped returns without raising events
        /// again.
        /// </summary>
        private void DoStop(DebugControlsState stopState)
        {
            if (stopState < DebugControlsState.Stopped)
            {
                throw new ExecuteException($"Invalid stop state \"{stopState}\"");
            }
            
            if (State >= DebugControlsState.Stopped)
            {
                return;
            }
            
            m_results.End();
            
            m_threadSteps.Clear();
            m_contexts.Clear();
            
            // After Stop, tracing stays on, so the next Trace call sees the Stopped state and
            // throws DebugStopException. After Disconnect, tracing is turned off.
            CanTrace = (stopState == DebugControlsState.Stopped);
            State = stopState;

            switch (State)
            {
                case DebugControlsState.Stopped:
                    OnStopped();
                    break;

                case DebugControlsState.Disconnected:
                    OnDisconnected();
                    break;
            }
        }

        #endregion


        #region events

        public event ExecTracerAttachedEventHandler Attached;
        public event ExecTracerEventHandler Detached;
        public event DebugControlsEventHandler Paused;
        public event DebugControlsEventHandler Continued;
        public event DebugControlsEventHandler SteppedOver;
        public event DebugControlsEventHandler SteppedIn;
        public event DebugControlsEventHandler SteppedOut;
        public event DebugControlsEventHandler Disconnected;
        public event DebugControlsEventHandler Stopped;
        public event DebugControlsEventHandler Resetted;
        
        #endregion

        /// <summary>
        /// Ignored unless paused. The filter is set before Proceed hands the action to the
        /// subclass.
        /// </summary>
        public void ProceedWith(DebugAction action, ContextIdentity context)
        {
            if (DebugControlsState.Paused == State)
            {
                ShouldPauseWith(context);
                Proceed(action);
            }
        }

        public void ProceedWith(DebugAction action, IEnumerable<ContextIdentity> contexts)
        {
            if (DebugControlsState.Paused == State)
            {
                ShouldPauseWith(contexts);
                Proceed(action);
            }
        }

        /// <summary>
        /// Like the other action methods here, does nothing unless the debugger is currently
        /// paused.
        /// </summary>
        public void Continue()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.Continue);
            }
        }

        public void StepOver()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.StepOver);
            }
        }

        public void StepIn()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.StepIn);
            }
        }

        public void StepOut()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.StepOut);
            }
        }

        public void Disconnect()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.Disconnect);
            }
        }

        /// <summary>
        /// Resumes while limiting future pauses to the context of the paused thread's current
        /// frame, as reported by Results.CurrentContext.
        /// </summary>
        public void ContinueWithCurrent()
        {
            ProceedWith(DebugAction.Continue, Results.CurrentContext);
        }

        public void StepOverWithCurrent()
        {
            ProceedWith(DebugAction.StepOver, Results.CurrentContext);
        }

        public void StepInWithCurrent()
        {
            ProceedWith(DebugAction.StepIn, Results.CurrentContext);
        }

        public void StepOutWithCurrent()
        {
            ProceedWith(DebugAction.StepOut, Results.CurrentContext);
        }

        public void ContinueWith(ContextIdentity context)
        {
            ProceedWith(DebugAction.Continue, context);
        }

        public void StepOverWith(ContextIdentity context)
        {
            ProceedWith(DebugAction.StepOver, context);
        }

        public void StepInWith(ContextIdentity context)
        {
            ProceedWith(DebugAction.StepIn, context);
        }

        public void StepOutWith(ContextIdentity context)
        {
            ProceedWith(DebugAction.StepOut, context);
        }

        public void ContinueWith(IEnumerable<ContextIdentity> contexts)
        {
            ProceedWith(DebugAction.Continue, contexts);
        }

        public void StepOverWith(IEnumerable<ContextIdentity> contexts)
        {
            ProceedWith(DebugAction.StepOver, contexts);
        }

        public void StepInWith(IEnumerable<ContextIdentity> contexts)
        {
            ProceedWith(DebugAction.StepIn, contexts);
        }

        public void StepOutWith(IEnumerable<ContextIdentity> contexts)
        {
            ProceedWith(DebugAction.StepOut, contexts);
        }

        public void Stop()
        {
            if (DebugControlsState.Paused == State)
            {
                Proceed(DebugAction.Stop);
            }
        }

        /// <summary>
        /// Has no effect unless the state is at or beyond Stopped, which only DoStop sets.
        /// </summary>
        public void Reset()
        {
            if (State >= DebugControlsState.Stopped)
            {
                m_results.Reset();
                
                try { Resetted?.Invoke(this); }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error occured during debugger {nameof(Resetted)} event | {e}");
                }
            }
        }

        #region fields
        
        /// <summary>
        /// Starts Disconnected, so Trace ignores frames until Attach switches the state to
        /// Debugging.
        /// </summary>
        public DebugControlsState State { get; private set; } = DebugControlsState.Disconnected;
        public TracerState TracerState { get; private set; } = TracerState.Detached;
        /// <summary>
        /// Set when stepping, continuing, attaching, detaching and stopping; Trace itself does not
        /// read it.
        /// </summary>
        public bool CanTrace { get; private set; } = true;

        protected readonly DebugBreakpointSet m_breakpoints = new DebugBreakpointSet();
        protected readonly DebugControlsData m_results = new DebugControlsData();
        /// <summary>
        /// Holds each thread's NextStep between Trace calls. A thread with no entry defaults to
        /// pausing on the next breakpoint.
        /// </summary>
        protected readonly Dictionary<DebugThreadId, NextStep> m_threadSteps = new Dictionary<DebugThreadId, NextStep>();
        /// <summary>
        /// Context filter for pausing; an empty set means any context may pause.
        /// </summary>
        protected readonly HashSet<ContextIdentity> m_contexts = new HashSet<ContextIdentity>();
        /// <summary>
        /// The default policy pauses on uncaught exceptions, and ResetPauseOnExceptionPolicy
        /// restores it.
        /// </summary>
        protected DebugPauseOnExceptionPolicy m_pauseOnExceptionPolicy = DebugPauseOnExceptionPolicy.PauseOnUncaught;

        #endregion


        #region interface

        
        public DebugBreakpointSet Breakpoints { get { return m_breakpoints; } }

        public IDebugData Results { get { return m_results; } }

        public event DebugControlsEventHandler PauseOnExceptionPolicyChanged;

        public DebugPauseOnExceptionPolicy PauseOnExceptionPolicy { get { return m_pauseOnExceptionPolicy; } }

        /// <summary>
        /// Takes effect on the next Trace call, because NextStep reads the policy from these
        /// controls each time.
        /// </summary>
        public void SetPauseOnExceptionPolicy(DebugPauseOnExceptionPolicy policy)
        {
            m_pauseOnExceptionPolicy = policy;
            OnPauseOnExceptionPolicyChanged();
        }

        public void ResetPauseOnExceptionPolicy()
        {
            m_pauseOnExceptionPolicy = DebugPauseOnExceptionPolicy.PauseOnUncaught;
            OnPauseOnExceptionPolicyChanged();
        }
        
        #endregion
        
        #region abstract

        protected abstract bool IsPausingThread();

        /// <summary>
        /// Called with the trace lock held and the state set to Paused. Its returned action decides
        /// how Trace continues.
        /// </summary>
        protected abstract DebugAction Pause();

        public abstract void Proceed(DebugAction action);

        #endregion


        #region virtual

        /// <summary>
        /// Example: with the filter {A}, frames from context B never pause; with an empty filter,
        /// frames from every context can pause.
        /// </summary>
        protected virtual bool CanPauseWith(ContextIdentity contextId)
        {
            return m_contexts.Count <= 0 || m_contexts.Contains(contextId);
        }

        protected virtual void OnAttached(Guid id)
        {
            // Handler exceptions are logged and swallowed here and in the other On methods, so a
            // faulty subscriber cannot break tracing.
            try { Attached?.Invoke(id, this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Attached)} event | {e}");
            }
        }

        protected virtual void OnDetached()
        {
            try { Detached?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Detached)} event | {e}");
            }
        }

        protected virtual void OnPaused()
        {
            try { Paused?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Paused)} event | {e}");
            }
        }

        protected virtual void OnContinued()
        {
            try { Continued?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Continued)} event | {e}");
            }
        }

        protected virtual void OnSteppedOver()
        {
            try { SteppedOver?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(SteppedOver)} event | {e}");
            }
        }

        protected virtual void OnSteppedIn()
        {
            try { SteppedIn?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(SteppedIn)} event | {e}");
            }
        }

        protected virtual void OnSteppedOut()
        {
            try { SteppedOut?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(SteppedOut)} event | {e}");
            }
        }

        protected virtual void OnStopped()
        {
            try { Stopped?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Stopped)} event | {e}");
            }
        }

        protected virtual void OnDisconnected()
        {
            try { Disconnected?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(Disconnected)} event | {e}");
            }
        }

        protected virtual void OnPauseOnExceptionPolicyChanged()
        {
            try { PauseOnExceptionPolicyChanged?.Invoke(this); }
            catch (Exception e)
            {
                RhinoCode.Logger.Error($"Error occured during debugger {nameof(PauseOnExceptionPolicyChanged)} event | {e}");
            }
        }

        /// <summary>
        /// Hooks for subclasses, called from Trace when the thread stack gains a frame or replaces
        /// its top frame. Both run with the trace lock held.
        /// </summary>
        protected virtual void OnStackFramePushed(ExecFrame pushed)
        {
            // empty
        }

        protected virtual void OnStackFrameSwapped(ExecFrame popped, ExecFrame pushed)
        {
            // empty
        }

        #endregion
        
        #region tracer
        
        /// <summary>
        /// A second Attach while attached returns early. Otherwise it begins a new run in the data,
        /// turns tracing on and moves to Debugging before raising Attached.
        /// </summary>
        public void Attach(Guid id)
        {
            if (TracerState.Attached == TracerState)
            {
                return;
            }
            
            m_results.Begin();
            CanTrace = true;
            
            TracerState = TracerState.Attached;
            State = DebugControlsState.Debugging;
            
            OnAttached(id);
        }
        
        /// <summary>
        /// Returns early when already detached. Otherwise it moves to Disconnected through DoStop,
        /// which does nothing if the state is already at or beyond Stopped.
        /// </summary>
        public void Detach()
        {
            if (TracerState.Detached == TracerState)
            {
                return;
            }
            
            m_results.End();
            CanTrace = false;
            
            TracerState = TracerState.Detached;
            DoStop(DebugControlsState.Disconnected);
            
            OnDetached();
        }

        public void Trace(ExecFrame frame)
        {
            // Frames that arrive while paused, when the subclass's IsPausingThread returns true,
            // are dropped before waiting. The lock is held across Pause and SemaphoreSlim is not
            // reentrant, so a Wait here from the thread holding it would block.
            if (DebugControlsState.Paused == State && IsPausingThread())
            {
                return;
            }

            s_traceLock.Wait();

            // Once Stopped, every later traced frame throws DebugStopException, which unwinds the
            // running code.
            if (DebugControlsState.Stopped == State)
            {
                s_traceLock.Release();
                throw new DebugStopException();
            }
            
            if (DebugControlsState.Disconnected == State)
            {
                s_traceLock.Release();
                return;
            }

            // A return carrying an exception is not pushed onto the stack. Under the
            // PauseOnUncaught policy and the context filter, it only checks whether the thread's
            // top frame is an exception event and pauses there if so.
            if (frame.IsReturnWithException)
            {
                DebugThreadId tsid = new DebugThreadId(frame.ContextId, frame.ThreadId);

                // pause on uncaught exception
                if (DebugPauseOnExceptionPolicy.PauseOnUncaught == m_pauseOnExceptionPolicy &&
                    CanPauseWith(frame.ContextId))
                {
                    if (m_results.GetThreadStack(tsid).TryPeek(out ExecFrame peeked) && ExecEvent.Exception == peeked.Event)
                    {
                        DoPauseOnReturnedException(tsid, peeked);
                    }
                }
                
                s_traceLock.Release();
                return;
            }

            DebugThreadId threadId = new DebugThreadId(frame.ContextId, frame.ThreadId);
            DebugThreadEventStack stack = m_results.GetThreadStack(threadId);
            // Example: a thread seen for the first time has no stored step, so it starts in
            // breakpoint mode.
            NextStep step = NextStep.PauseOnNextBreakpoint();
            if (m_threadSteps.TryGetValue(threadId, out var previous))
            {
                step = previous;
            }

            // Each event updates the per-thread stack. When the stack reports a change, overwrite
            // tells replacing the top frame apart from adding a new one, and that choice selects
            // the hook.
            switch (frame.Event)
            {
                case ExecEvent.Call:
                {
                    if (stack.OnCall(frame))
                    {
                        OnStackFramePushed(frame);
                    }

                    break;
                }

                case ExecEvent.Return:
                {
                    if (stack.OnReturn(frame, out bool overwrite, out ExecFrame previousFrame))
                    {
                        if (overwrite)
                        {
                            OnStackFrameSwapped(previousFrame, frame);
                        }
                        else
                        {
                            OnStackFramePushed(frame);
                        }
                    }

                    break;
                }

                case ExecEvent.Line:
                {
                    if (stack.OnLine(frame, out bool overwrite, out ExecFrame previousFrame))
                    {
                        if (overwrite)
                        {
                            OnStackFrameSwapped(previousFrame, frame);
                        }
                        else
                        {
                            OnStackFramePushed(frame);
                        }
                    }

                    break;
                }

                case ExecEvent.Exception:
                {
                    if (stack.OnException(frame, out bool overwrite, out ExecFrame previousFrame))
                    {
                        if (overwrite)
                        {
                            OnStackFrameSwapped(previousFrame, frame);
                        }
                        else
                        {
                            OnStackFramePushed(frame);
                        }
                    }

                    break;
                }
            }

            // The stack may offer several candidate pause frames per trace. proceed is updated
            // after each pause, so later candidates are judged by the newly chosen step.
            NextStep proceed = step;
            while (stack.TryGetNextPauseFrame(out ExecFrame pauseFrame))
            {
                if (!CanPauseWith(pauseFrame.ContextId))
                {
                    continue;
                }

                if (proceed.ShouldPause(this, pauseFrame, stack, out ExecFrame headFrame))
                {
                    DebugAction todo = DoPause(threadId, headFrame);

                    switch (todo)
                    {
                        // Continue drops any depth stepping and waits for an active breakpoint;
                        // tracing may turn off if no breakpoint is active.
                        case DebugAction.Continue:
                            proceed = NextStep.PauseOnNextBreakpoint();
                            DoContinue(threadId, proceed, m_breakpoints.HasActive());
                            break;

                        // Stepping from an exception frame falls back to breakpoint mode.
                        // Otherwise the depth-based step records the stack's current depth.
                        case DebugAction.StepOver:
                            proceed = ExecEvent.Exception == headFrame.Event
                                ? NextStep.PauseOnNextBreakpoint()
                                : NextStep.PauseOnSameDepth(stack);
                            DoStepOver(threadId, proceed);
                            break;

                        case DebugAction.StepIn:
                            proceed = ExecEvent.Exception == headFrame.Event
                                ? NextStep.PauseOnNextBreakpoint()
                                : NextStep.PauseOnInnrDepth(stack);
                            DoStepIn(threadId, proceed);
                            break;

                        case DebugAction.StepOut:
                            proceed = ExecEvent.Exception == headFrame.Event
                                ? NextStep.PauseOnNextBreakpoint()
                                : NextStep.PauseOnOutrDepth(stack);
                            DoStepOut(threadId, proceed);
                            break;

                        case DebugAction.Stop:
                            proceed = NextStep.DoNotPause();
                            DoStop(DebugControlsState.Stopped);
                            s_traceLock.Release();

                            throw new DebugStopException();

                        // DoNotPause lets the remaining candidates of this call pass without
                        // pausing.
                        case DebugAction.Disconnect:
                            proceed = NextStep.DoNotPause();
                            DoStop(DebugControlsState.Disconnected);
                            break;
                    }
                }
            }

            s_traceLock.Release();
        }

        public void BeginContextGroup(ContextIdentity contextId)
        {
            m_results.BeginContextGroup(contextId);
        }

        public void BeginContext(ContextIdentity contextId)
        {
            m_results.BeginContext(contextId);
        }

        public void EndContext(ContextIdentity contextId)
        {
            m_results.EndContext(contextId);
        }

        #endregion
    }
}
