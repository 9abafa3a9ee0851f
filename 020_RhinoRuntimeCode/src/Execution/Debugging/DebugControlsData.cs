/*
 * Holds what the debugger records across runs: a counter bumped by each Begin, the contexts
 * started in each run, whether each context is still running, and one event stack per context and
 * thread pair. DebugControls writes to it while tracing and pausing, and the query methods read it
 * back as ExecThread snapshots. Begin drops thread stacks and running flags but keeps the contexts
 * of earlier runs. Only Reset clears everything and restarts the run numbering.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    public sealed class DebugControlsData : IDebugData, IExecTracerResults
    {
        /// <summary>
        /// Zero until the first Begin, so the first run is numbered 1.
        /// </summary>
        private int _runId = 0;

        private readonly Dictionary<DebugThreadId, DebugThreadEventStack> _threadsByContext =
            new Dictionary<DebugThreadId, DebugThreadEventStack>();

        /// <summary>
        /// A run that starts no context gets no entry here.
        /// </summary>
        private readonly Dictionary<int, HashSet<ContextIdentity>> _contextsByRun = new Dictionary<int, HashSet<ContextIdentity>>();

        private readonly Dictionary<ContextIdentity, bool> _statusByContext = new Dictionary<ContextIdentity, bool>();

        public ExecThread CurrentThread { get; private set; } = ExecThread.Empty;

        public void Begin()
        {
            ++_runId;
            _threadsByContext.Clear();
            _statusByContext.Clear();
            CurrentThread = ExecThread.Empty;
        }

        public void BeginContextGroup(ContextIdentity id)
        {
            // empty
        }

        public void BeginContext(ContextIdentity contextId)
        {
            if (null == contextId)
            {
                throw new ArgumentNullException(nameof(contextId));
            }

            // The set for the current run is created by its first context, and the HashSet absorbs
            // duplicate ids.
            if (!_contextsByRun.ContainsKey(_runId))
            {
                _contextsByRun[_runId] = new HashSet<ContextIdentity>();
            }
            _contextsByRun[_runId].Add(contextId);
            
            _statusByContext[contextId] = true;
        }

        public void EndContext(ContextIdentity contextId)
        {
            _statusByContext[contextId] = false;
        }

        /// <summary>
        /// A stack must already exist for id; Trace creates it through GetThreadStack before any
        /// pause. Otherwise the dictionary lookup throws KeyNotFoundException.
        /// </summary>
        public void SetCurrentThread(DebugThreadId id, ExecFrame head)
        {
            DebugThreadEventStack stack = _threadsByContext[id];
            CurrentThread = new ExecThread(id.ThreadId, stack.GetFramesWithHead(head));
        }

        /// <summary>
        /// Creates an empty stack on first use, so callers always get a stack back.
        /// </summary>
        public DebugThreadEventStack GetThreadStack(DebugThreadId id)
        {
            if (!_threadsByContext.ContainsKey(id))
            {
                _threadsByContext[id] = new DebugThreadEventStack();
            }

            return _threadsByContext[id];
        }

        public void End()
        {
            // empty
        }

        public void Reset()
        {
            _runId = 0;
            _contextsByRun.Clear();
            _threadsByContext.Clear();
            _statusByContext.Clear();
            CurrentThread = ExecThread.Empty;
        }

        /// <summary>
        /// Returns the last run key as the dictionary enumerates it, or 0 when no context has
        /// begun. Example: contexts started after the first and second Begin give keys 1 and 2, so
        /// the result is 2.
        /// </summary>
        public int GetRunCount()
        {
            return _contextsByRun.Keys.Any()
                ? _contextsByRun.Keys.Last()
                : 0;
        }

        public ContextIdentity GetLastContext()
        {
            return GetContexts(GetRunCount()).Last();
        }

        /// <summary>
        /// Throws MissingRunException for a run with no contexts. Within a run, Last follows the
        /// HashSet's enumeration order.
        /// </summary>
        public ContextIdentity GetLastContext(int run)
        {
            if (_contextsByRun.TryGetValue(run, out var set))
            {
                return set.Last();
            }
            
            throw new MissingRunException(run);
        }

        public IEnumerable<ContextIdentity> GetContexts(int run)
        {
            if (_contextsByRun.TryGetValue(run, out var set))
            {
                return set;
            }
            
            throw new MissingRunException(run);
        }

        public int ContextCount
        {
            get
            {
                int count = 0;
                
                foreach (var set in _contextsByRun.Values)
                {
                    count += set.Count;
                }

                return count;
            }
        }

        public ContextIdentity CurrentContext
        {
            get
            {
                ExecFrame frame = CurrentThread?.CurrentFrame;
                
                if (null != frame)
                {
                    // A frame with the Unknown context falls back to the last context of the
                    // latest run. With no current frame, the result is ContextIdentity.Empty.
                    return frame.ContextId == ContextIdentity.Unknown ? GetLastContext() : frame.ContextId;
                }
                
                return ContextIdentity.Empty;
            }
        }

        public IEnumerable<ContextIdentity> GetContexts()
        {
            foreach (var set in _contextsByRun.Values)
            {
                foreach (var id in set)
                {
                    yield return id;
                }
            }
        }

        /// <summary>
        /// Contexts never begun report false, as do contexts ended by EndContext.
        /// </summary>
        public bool IsRunning(ContextIdentity contextId)
        {
            if (_statusByContext.TryGetValue(contextId, out bool status))
            {
                return status;
            }

            return false;
        }

        public int ThreadCount { get { return _threadsByContext.Keys.Count; } }

        public IEnumerable<ExecThread> GetThreads()
        {
            foreach (var pair in _threadsByContext)
            {
                yield return new ExecThread(pair.Key.ThreadId, pair.Value);
            }
        }

        public IEnumerable<ExecThread> GetThreads(int run)
        {
            if (!_contextsByRun.TryGetValue(run, out HashSet<ContextIdentity> ids))
            {
                yield break;
            }

            foreach (var pair in _threadsByContext)
            {
                // A thread belongs to the run when any frame on its stack has a context started in
                // that run.
                bool ok = pair.Value.Any(f => ids.Contains(f.ContextId));
                if (ok)
                {
                    yield return new ExecThread(pair.Key.ThreadId, pair.Value);
                }
            }
        }

        public IEnumerable<ExecThread> GetThreads(int run, ContextIdentity contextId)
        {
            // Yields nothing when the run is unknown or did not start this context.
            if (!_contextsByRun.TryGetValue(run, out HashSet<ContextIdentity> ids) || !ids.Contains(contextId))
            {
                yield break;
            }

            foreach (var pair in _threadsByContext)
            {
                bool ok = pair.Value.Any(f => f.ContextId == contextId);
                if (ok)
                {
                    yield return new ExecThread(pair.Key.ThreadId, pair.Value);
                }
            }
        }

        public IEnumerable<ExecThread> GetErroredThreads(ContextIdentity contextId)
        {
            foreach (var pair in _threadsByContext)
            {
                // A thread counts as errored when its key matches the context and its top frame is
                // an exception event.
                bool ok = pair.Key.Id == contextId 
                          && pair.Value.TryPeek(out ExecFrame f) && ExecEvent.Exception == f.Event;

                if (ok)
                {
                    yield return new ExecThread(pair.Key.ThreadId, pair.Value);
                }
            }
        }
    }
}
