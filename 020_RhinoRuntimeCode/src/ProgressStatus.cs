using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents the progress of an object. 
    /// </summary>
    /// <typeparam name="TOwner">The type of the object.</typeparam>
    public abstract class ProgressStatus<TOwner> : IProgressStatus
    {
        protected readonly TOwner m_owner;

        /// <summary>
        /// Signaled while the status is complete. It starts signaled because the initial state is
        /// ready.
        /// </summary>
        protected ManualResetEvent m_lock = new ManualResetEvent(initialState: true);

        bool _beginInit;
        bool _endInit;

        public IProgressState Progress { get; protected set; } = new ProgressReadyState(string.Empty);

        protected ProgressStatus(TOwner owner)
        {
            m_owner = owner;
        }

        /// <summary>
        /// Gets the current phase of the operation.
        /// </summary>
        public ProgressPhase GetPhase()
        {
            // A query is checked first. Any plain ProgressState counts as in progress, whatever
            // its Value.
            switch (Progress)
            {
                case IProgressQuery query:
                    return query.IsWaiting ? ProgressPhase.InQuery : ProgressPhase.InProgress;

                case ProgressReadyState _:
                    return ProgressPhase.CompleteAndReady;

                case ProgressErroredState _:
                    return ProgressPhase.CompleteAndErrored;

                default:
                    return ProgressPhase.InProgress;
            }
        }

        /// <summary>
        /// Gets whether the build is waiting for a response from a query.
        /// </summary>
        public bool IsWaiting => GetPhase() == ProgressPhase.InQuery;

        /// <summary>
        /// Gets whether the build is complete and ready to go.
        /// </summary>
        public bool IsReady => GetPhase() == ProgressPhase.CompleteAndReady;
                
        /// <summary>
        /// Gets whether the build is complete and in an error state.
        /// </summary>
        public bool IsErrored => GetPhase() == ProgressPhase.CompleteAndErrored;
        
        /// <summary>
        /// Gets whether the build is complete.
        /// </summary>
        /// <remarks>Completion does not indicate a success.</remarks>
        public bool IsComplete => GetPhase() > ProgressPhase.InProgress;

        /// <summary>
        /// Wait until the build is complete (either succeeded or failed).
        /// </summary>
        public bool WaitReady()
        {
            // Fast path. Otherwise this blocks until ChangeState enters a complete state. Always
            // returns true.
            if (IsComplete)
            {
                return true;
            }

            m_lock.WaitOne();
            return true;
        }



        /// <summary>
        /// Wait until the build is complete (either succeeded or failed).
        /// </summary>
        public async Task<bool> WaitReadyAsync()
        {
            if (IsComplete)
            {
                return true;
            }

            // Blocks a thread-pool thread on the event instead of the caller.
            await Task.Run<bool>(m_lock.WaitOne);
            return true;
        }

        public void BeginInit()
        {
            BeginInit(string.Empty);
        }

        public void BeginInit(string message)
        {
            // A repeat call is ignored until the current cycle has ended with EndInit.
            if (_beginInit && !_endInit)
                return;

            BeginStep(message, 0f);
            _beginInit = true;
            _endInit = false;
        }



        public void BeginStep(string message, float progress)
        {
            ChangeState(Progress, new ProgressState(progress, message));
        }

        public TChoice BeginQuery<TChoice>(ProgressQuery<TChoice> query) where TChoice : IProgressQueryChoice
        {
            ChangeState(Progress, query);
            // Blocks the caller until the query is answered. Progress stays on the query
            // afterwards.
            query.Wait();
            return query.Choice;
        }

        

        public void EndStep(string message)
        {
            // Keeps the current Value. Called after completion, it replaces the complete state
            // with an in-progress one and resets the event.
            ChangeState(Progress, new ProgressState(Progress.Value, message));
        }

        public void EndInit()
        {
            EndInit(string.Empty);
        }

        public void EndInit(string message)
        {
            // A repeat call returns before the null check, so a null message is rejected only on
            // the first call.
            if (_endInit)
                return;

            if (message is null)
            {
                throw new ArgumentNullException(nameof(message));
            }

            var from = Progress;
            var to = new ProgressReadyState(message);
            ChangeState(from, to);
            _endInit = true;
        }

        public void EndInit(string message, Diagnostic diagnostic)
        {
            if (diagnostic is null) { throw new ArgumentNullException(nameof(diagnostic)); }
            EndInit(message, new[] { diagnostic });
        }

        public void EndInit(string message, IEnumerable<Diagnostic> diagnostics)
        {
            if (_endInit)
                return;

            if (message is null) { throw new ArgumentNullException(nameof(message)); }
            if (diagnostics is null) { throw new ArgumentNullException(nameof(diagnostics)); }

            var from = Progress;
            IProgressState to;

            // Attach diagnostics to the completion state.
            if (diagnostics is not null)
            {
                // Any non-null sequence, even an empty one, ends in the errored state.
                var err = new ProgressErroredState(message);
                foreach (var d in diagnostics)
                {
                    err.Diagnostics.Add(d);
                }
                to = err;
            }
            else
            {
                to = new ProgressReadyState(message);
            }

            ChangeState(from, to);
            _endInit = true;
        }

        protected virtual void OnStateChanged(ProgressChangedEventArgs args) { }

        void ChangeState(IProgressState from, IProgressState to)
        {
            // Progress is assigned before the event is set, so released waiters see the new state.
            Progress = to;
            if (IsComplete)
            {
                m_lock.Set();
            }
            else
            {
                m_lock.Reset();
            }

            // Handler errors are logged and never thrown, so a state change always completes.
            try
            {
                OnStateChanged(new ProgressChangedEventArgs(from));
            }
            catch (Exception ex)
            {
                RhinoCode.Logger.Error($"Error updating \"{m_owner}\" state | {ex}");
            }
        }
    }
}
