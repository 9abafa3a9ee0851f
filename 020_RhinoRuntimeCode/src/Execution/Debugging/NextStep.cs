/*
 * Encodes the stepping rule a thread follows after a pause: a kind plus the stack depth recorded
 * when the step was chosen. ShouldPause compares each candidate frame's event and the stack's
 * current EventDepth with that depth. It also consults the controls for breakpoints and the
 * exception policy.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    public class NextStep
    {
        private readonly int _stepDepth;
        private readonly NextStepKind _stepKind = NextStepKind.PauseOnNextTrace;
        
        
        public static NextStep DoNotPause()
        {
            // Depth -1 marks kinds that ignore depth.
            return new NextStep(NextStepKind.DoNotPause, -1);
        }
        
        public static NextStep PauseOnNextBreakpoint()
        {
            return new NextStep(NextStepKind.PauseOnNextBreakpoint, -1);
        }
        
        public static NextStep PauseOnSameDepth(DebugThreadEventStack stack)
        {
            return new NextStep(NextStepKind.PauseOnSameStackLevel, stack.EventDepth);
        }
        
        public static NextStep PauseOnOutrDepth(DebugThreadEventStack stack)
        {
            return new NextStep(NextStepKind.PauseOnOutrStackLevel, stack.EventDepth);
        }
        
        public static NextStep PauseOnInnrDepth(DebugThreadEventStack stack)
        {
            return new NextStep(NextStepKind.PauseOnInnrStackLevel, stack.EventDepth);
        }

        private NextStep(NextStepKind kind)
        {
            _stepKind = kind;
        }

        private NextStep(NextStepKind kind, int depth)
            : this(kind)
        {
            _stepDepth = depth;
        }

        public bool ShouldPause(DebugControls controls, ExecFrame frame, DebugThreadEventStack stack, out ExecFrame headFrame)
        {
            // The candidate frame is also the head frame reported back to the pause.
            headFrame = frame;
            
            NextStepKind kind = _stepKind;
            // Example: a step taken at depth 3 gives inner 4 and outer 2; at depth 0, outer is
            // clamped to 0.
            int inner = _stepDepth + 1;
            

            int outer = _stepDepth - 1;
            outer = (outer >= 0) ? outer : 0;
            
            if (NextStepKind.DoNotPause == kind)
            {
                return false;
            }

            if (ExecEvent.Empty == frame.Event)
            {
                return false;
            }

            // Under PauseOnUncaught, exception frames pause whatever the kind, except for
            // DoNotPause.
            if (ExecEvent.Exception == frame.Event && DebugPauseOnExceptionPolicy.PauseOnUncaught == controls.PauseOnExceptionPolicy)
            {
                return true;
            }

            switch (kind)
            {
                case NextStepKind.PauseOnNextTrace:
                    if (ExecEvent.Return == frame.Event)
                    {
                        return false;
                    }
                    // Pauses on any non-return event unless EventDepth is 0.
                    return 0 != stack.EventDepth;
                
                case NextStepKind.PauseOnNextBreakpoint:
                    if (ExecEvent.Return == frame.Event || ExecEvent.Exception == frame.Event)
                    {
                        return false;
                    }
                    // Only the first breakpoint that matches is considered, so its IsActive alone
                    // decides, even if a later match is active.
                    var foundBreakpoint = FindBreakpointFor(controls, frame);
                    return null != foundBreakpoint && foundBreakpoint.IsActive;
                
                case NextStepKind.PauseOnSameStackLevel:
                {
                    // Example for a step over at depth 2: a line at depth 3 inside a call is
                    // skipped, and the next line at depth 2 pauses. A return that leaves the depth
                    // below 2 also pauses.
                    if (ExecEvent.Return == frame.Event)
                    {
                        return stack.EventDepth < _stepDepth;
                    }
                    return
                        (stack.EventDepth == _stepDepth && stack.EventDepth > 0) &&
                        CanPauseWithPausePolicy(controls, frame);
                }

                case NextStepKind.PauseOnInnrStackLevel:
                {
                    if (ExecEvent.Return == frame.Event)
                    {
                        return stack.EventDepth < _stepDepth;
                    }

                    // Any non-return event at the recorded depth or deeper can pause.
                    if (stack.EventDepth >= _stepDepth)
                    {
                        return CanPauseWithPausePolicy(controls, frame);
                    }

                    return stack.EventDepth == inner && CanPauseWithPausePolicy(controls, frame);
                }

                case NextStepKind.PauseOnOutrStackLevel:
                {
                    if (ExecEvent.Empty == frame.Event)
                    {
                        return false;
                    }

                    if (ExecEvent.Return == frame.Event)
                    {
                        return stack.EventDepth < _stepDepth;
                    }
                    
                    // Example: stepping out from depth 3 pauses at the next non-return event at
                    // depth 2. A return below depth 3 also pauses.
                    return
                        (stack.EventDepth == outer && stack.EventDepth > 0) &&
                        CanPauseWithPausePolicy(controls, frame);
                }

                default:
                    return false;
            }
        }

        /// <summary>
        /// Scans the controls' breakpoint set in its enumeration order and returns null when
        /// nothing matches.
        /// </summary>
        private DebugBreakpoint FindBreakpointFor(DebugControls d, ExecFrame frame)
        {
            foreach (DebugBreakpoint breakpoint in d.Breakpoints)
            {
                if (breakpoint.Matches(frame))
                {
                    return breakpoint;
                }
            }
            return null;
        }

        /// <summary>
        /// Exception frames reach this only when the policy is not PauseOnUncaught, because
        /// ShouldPause returns true for them earlier otherwise. So here they never pause.
        /// </summary>
        private bool CanPauseWithPausePolicy(DebugControls controls, ExecFrame frame)
        {
            if (ExecEvent.Exception == frame.Event
                && DebugPauseOnExceptionPolicy.PauseOnUncaught != controls.PauseOnExceptionPolicy)
            {
                return false;
            }

            return true;
        }
    }
}
