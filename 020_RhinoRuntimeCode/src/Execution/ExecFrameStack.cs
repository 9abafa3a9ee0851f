/*
 * Holds an unchanging snapshot of a thread's frames, with the frame returned by TryPeek at index
 * 0. At construction it classifies the snapshot once into an ExecFrameStackState, based on that
 * first frame.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution
{
    public class ExecFrameStack : IEnumerable<ExecFrame>
    {
        public static ExecFrameStack Empty { get; } = new();

        protected readonly ExecFrame[] m_frames;
        public int Length { get; }
        
        public ExecFrameStackState State { get; }

        private ExecFrameStack()
        {
            m_frames = System.Array.Empty<ExecFrame>();
        }

        public ExecFrameStack(IEnumerable<ExecFrame> frames)
        {
            // Copies the input, so later changes to the source sequence do not alter Length or
            // State, both of which are computed once here.
            m_frames = frames.ToArray();
            Length = m_frames.Length;
            State = GetState();
        }

        public bool TryPeek(out ExecFrame frame)
        {
            frame = null;
            if (m_frames.Length == 0)
                return false;

            frame = m_frames[0];
            return true;
        }

        /// <summary>
        /// Only the first frame's event decides the state. Example: [Return] gives Returning, while
        /// [Return, Call] falls through to HasFrames. Any stack whose first frame is an Exception
        /// frame gives Errored, and no frames gives Empty.
        /// </summary>
        private ExecFrameStackState GetState()
        {
            if (m_frames.Length > 0)
            {
                switch (m_frames[0].Event)
                {
                    case ExecEvent.Return:
                        if (m_frames.Length == 1)
                        {
                            return ExecFrameStackState.Returning;
                        }
                        break;
                    case ExecEvent.Exception:
                        return ExecFrameStackState.Errored;
                }
                return ExecFrameStackState.HasFrames;
            }
            return ExecFrameStackState.Empty;
        }

        #region Enumerator

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public IEnumerator<ExecFrame> GetEnumerator()
        {
            foreach (var frame in m_frames)
            {
                yield return frame;
            }
        }

        #endregion
    }
}
