/*
 * Describes one snapshot of running code: which event fired (call, line, return or exception), in
 * which context, thread and frame, at which code location, and any error attached. The static
 * factories are the entry points, and each builds an ExecFrameWithScope. The protected
 * constructors chain so that the exception overloads first set the common identity fields and then
 * attach the error. Subclasses supply slot listing, re-triggering at a new event, and expression
 * parsing and evaluation, while EmptyFrame stands in where no frame exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class ExecFrame : IEquatable<ExecFrame>
    {
        /// <summary>
        /// Shared placeholder frame whose identity fields are all their Empty values and whose
        /// slots, parsing and evaluation yield nothing.
        /// </summary>
        public static ExecFrame Empty { get; } = new EmptyFrame();

        public ExecEvent Event { get; }

        public ContextIdentity ContextId { get; } = ContextIdentity.Empty;
        public ExecThreadId ThreadId { get; } = ExecThreadId.Empty;
        public ExecFrameId FrameId { get; } = ExecFrameId.Empty;

        public CodeReference Reference { get; } = CodeReference.Empty;

        /// <summary>
        /// Set only by the exception-taking constructor chain. It is false for every frame built
        /// without an exception.
        /// </summary>
        public bool IsReturnWithException { get; }

        public ExecException Exception { get; } = ExecException.Empty;

        #region Factory
        
        public static ExecFrame OnCall(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecFrameScope scope)
        {
            return new ExecFrameWithScope(context, threadId, frameId, reference, ExecEvent.Call, scope);
        }

        public static ExecFrame OnLine(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecFrameScope scope)
        {
            return new ExecFrameWithScope(context, threadId, frameId, reference, ExecEvent.Line, scope);
        }

        public static ExecFrame OnReturn(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecFrameScope scope)
        {
            return new ExecFrameWithScope(context, threadId, frameId, reference, ExecEvent.Return, scope);
        }

        /// <summary>
        /// Return variant for a call that ends by raising. The event stays Return but the error is
        /// attached, which makes IsReturnWithException true unless the exception equals
        /// ExecException.Empty.
        /// </summary>
        public static ExecFrame OnReturn(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecException exception)
        {
            return new ExecFrameWithScope(context, threadId, frameId, reference, ExecEvent.Return, exception);
        }

        public static ExecFrame OnException(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecException exception)
        {
            return new ExecFrameWithScope(context, threadId, frameId, reference, exception);
        }

        /// <summary>
        /// Converts the .NET exception into an ExecException (type full name, message and stack
        /// trace) before building the frame.
        /// </summary>
        public static ExecFrame OnException(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            Exception exception)
        {
            return new ExecFrameWithScope(
                context, threadId, frameId, reference, new ExecException(exception)
            );
        }

        public static ExecFrame OnException(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            string exceptionId, string exceptionMessage, string exceptionDescription)
        {
            return new ExecFrameWithScope(
                context, threadId, frameId, reference, new ExecException(exceptionId, exceptionMessage, exceptionDescription)
            );
        }
        
        #endregion
        
        #region Ctor

        protected ExecFrame()
        { }

        protected ExecFrame(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecEvent execEvent)
        {
            ContextId = context;
            Event = execEvent;
            ThreadId = threadId;
            FrameId = frameId;
            Reference = reference;
        }

        /// <summary>
        /// Fixes the event to Exception, so frames built through this constructor never report
        /// IsReturnWithException.
        /// </summary>
        protected ExecFrame(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecException exception)
            : this(context, threadId, frameId, reference, ExecEvent.Exception, exception)
        { }

        protected ExecFrame(ContextIdentity context, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference,
            ExecEvent execEvent, ExecException exception) : this(context, threadId, frameId, reference, execEvent)
        {
            Exception = exception;
            // Compares by value against ExecException.Empty. Example: event Return with an
            // exception whose Id is "System.InvalidOperationException" gives true. The same
            // exception under event Exception gives false, and Return with ExecException.Empty
            // gives false.
            IsReturnWithException = (execEvent == ExecEvent.Return) && !ExecException.Empty.Equals(exception);
        }

        #endregion
        
        public abstract ExecFrame TriggerAt(ExecEvent execEvent, CodeReference reference);

        public abstract IEnumerable<ExecSlot> GetSlots();
        
        /// <summary>
        /// Materializes GetSlots with ToArray inside the try, so errors raised lazily by a
        /// subclass's enumeration are caught too. On failure it logs through RhinoCode.Logger,
        /// leaves slots null and returns false.
        /// </summary>
        public bool TryGetSlots(out ExecSlot[] slots)
        {
            slots = null;
            try
            {
                slots = GetSlots().ToArray();
                return true;
            }
            catch (Exception exception)
            {
                RhinoCode.Logger.Error($"Error getting frame slots | {exception}");
            }
            return false;
        }
        
        public abstract bool HasModified(ExecValue value, ExecFrame prevFrame);

        public abstract ExecExpression Parse(string expression);
        public abstract bool TryEval(ExecExpression expression, out ExecValue result);

        #region Equality

        public static bool operator !=(ExecFrame left, ExecFrame right) => !(left == right);

        /// <summary>
        /// Null-aware equality: two nulls are equal and a null never equals a non-null. Otherwise
        /// it defers to the virtual Equals, so subclass overrides apply.
        /// </summary>
        public static bool operator ==(ExecFrame left, ExecFrame right)
        {
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        /// <summary>
        /// Compares event, context, thread, frame id, code reference and exception.
        /// IsReturnWithException is not compared separately because it follows from event and
        /// exception.
        /// </summary>
        public virtual bool Equals(ExecFrame other)
        {
            if (other is null)
                return false;

            return (
                Event.Equals(other.Event)
             && ContextId.Equals(other.ContextId)
             && ThreadId.Equals(other.ThreadId) 
             && FrameId.Equals(other.FrameId)
             && Reference.Equals(other.Reference)
             && Exception.Equals(other.Exception));
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as ExecFrame);
        }

        /// <summary>
        /// Hashes only Event, which all equal frames share. Frames that differ only in location or
        /// thread therefore collide in hash-based collections but still compare unequal.
        /// </summary>
        public override int GetHashCode() => Event.GetHashCode();

        #endregion

        #region Nested Type: EmptyFrame

        private sealed class EmptyFrame : ExecFrame
        {
            public EmptyFrame()
            { }

            public EmptyFrame(ContextIdentity context, ExecEvent execEvent, ExecThreadId threadId, ExecFrameId frameId, CodeReference reference)
                : base(context, threadId, frameId, reference, execEvent)
            { }

            /// <summary>
            /// Keeps context, thread and frame id, replaces only the event and the code reference,
            /// and returns a new EmptyFrame instead of changing this one.
            /// </summary>
            public override ExecFrame TriggerAt(ExecEvent execEvent, CodeReference reference)
                => new EmptyFrame(ContextId, execEvent, ThreadId, FrameId, reference);

            public override IEnumerable<ExecSlot> GetSlots()
                => Enumerable.Empty<ExecSlot>();
            
            /// <summary>
            /// Reports whether the previous frame can evaluate the value's expression. When
            /// prevFrame is also an EmptyFrame, its TryEval always returns false.
            /// </summary>
            public override bool HasModified(ExecValue value, ExecFrame prevFrame)
                => prevFrame.TryEval(value.Expression, out _);

            public override ExecExpression Parse(string expression) => ExecExpression.Empty;
            /// <summary>
            /// Evaluation always fails with a null result, so callers must check the return value
            /// before using result.
            /// </summary>
            public override bool TryEval(ExecExpression expression, out ExecValue result)
            {
                result = null;
                return false;
            }
        }

        #endregion
    }
}
