/*
 * Pairs a thread identifier with a snapshot of its frames and exposes the first frame of that
 * stack as the current one.
 */
using System;
using System.Collections.Generic;
namespace Rhino.Runtime.Code.Execution
{
    public class ExecThread : IEquatable<ExecThread>
    {
        public static ExecThread Empty { get; } = new();

        public ExecThreadId Id { get; protected set; } = ExecThreadId.Empty;
        public ExecFrameStack Frames { get; protected set; } = ExecFrameStack.Empty;

        public ExecFrame CurrentFrame { get; protected set; } = ExecFrame.Empty;

        protected ExecThread()
        { }

        public ExecThread(ExecThreadId id, IEnumerable<ExecFrame> frames)
        {
            Id = id;
            Frames = new ExecFrameStack(frames);
            // An empty frame list leaves CurrentFrame at ExecFrame.Empty rather than null.
            if (Frames.TryPeek(out var currentFrame))
            {
                CurrentFrame = currentFrame;
            }
        }

        /// <summary>
        /// Identity is by Id only: two snapshots of the same thread taken at different points
        /// compare equal, matching the Id-based hash.
        /// </summary>
        public virtual bool Equals(ExecThread other)
        {
            if (other is null)
                return false;

            return (Id.Equals(other.Id));
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as ExecThread);
        }

        public override int GetHashCode() => Id.GetHashCode();
    }
}
