/*
 * Tracks a stack of execution events and a small stack of frames at which the debugger should
 * pause next. Each On* handler checks the event kind, pops the frames the new event supersedes,
 * clears the pause stack and normally pushes the new frame onto both stacks. A return or exception
 * frame left on top is popped by the next event. Enumeration runs top first, newest event first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Debugging {

  public sealed class DebugThreadEventStack : IEnumerable<ExecFrame> {
    private readonly Stack<ExecFrame> _eventStack = new Stack<ExecFrame>(STACK_INIT_CAPACITY);
    private readonly Stack<ExecFrame> _pauseStack = new Stack<ExecFrame>(FRAME_STACK_INIT_CAPACITY);

    private const int STACK_INIT_CAPACITY = 32;
    private const int FRAME_STACK_INIT_CAPACITY = 2;

    public int EventDepth => _eventStack.Count;

    /// <summary>
    /// Pops rather than peeks, so each pause frame is handed out once. After OnLine has queued an
    /// implicit return, the first call yields that return and the second yields the line frame.
    /// </summary>
    public bool TryGetNextPauseFrame(out ExecFrame frame) {
      frame = null;
      if (_pauseStack.Count <= 0)
        return false;

      frame = _pauseStack.Pop();
      return true;
    }

    /// <summary>
    /// Skip(1) drops the current top, which the head stands in for, so the head is followed by the
    /// older frames, newest first.
    /// </summary>
    public IEnumerable<ExecFrame> GetFramesWithHead(ExecFrame head) {
      yield return head;

      if (_eventStack.Count < 1)
        yield break;

      foreach (var parent in _eventStack.Skip(1)) {
        yield return parent;
      }
    }

    public bool TryPeek(out ExecFrame frame) {
      frame = null;
      if (_eventStack.Count <= 0)
        return false;

      frame = _eventStack.Peek();
      return true;
    }

    /// <summary>
    /// A return or exception left on top is discarded first. The call then becomes both the only
    /// pause frame and the new top event.
    /// </summary>
    public bool OnCall(ExecFrame frame) {
      if (ExecEvent.Call != frame.Event)
        throw new ArgumentException($"{frame} event must be {ExecEvent.Call}");

      ExecFrame poped;
      TryPopReturnOrExceptionFrame(out poped);

      _pauseStack.Clear();
      _pauseStack.Push(frame);
      _eventStack.Push(frame);

      return true;
    }

    public bool OnLine(ExecFrame frame, out bool hasPopped, out ExecFrame popped) {
      if (ExecEvent.Line != frame.Event)
        throw new ArgumentException($"{frame} event must be {ExecEvent.Line}");

      popped = null;
      hasPopped = false;
      var addImplicitReturnAtNextResume = false;

      ExecFrame pausedFrame;
      ExecFrame topEventFrame;
      // A return from a different frame left on top means this line resumes a caller. If the line
      // then replaces that caller's earlier entry, a return frame at the caller's previous
      // reference is queued above the line.
      if (TryPopReturnOrExceptionFrame(out topEventFrame) && topEventFrame.Event == ExecEvent.Return && topEventFrame.FrameId != frame.FrameId) {
        addImplicitReturnAtNextResume = true;
      }

      _pauseStack.Clear();
      _pauseStack.Push(frame);

      if (TryPeek(out pausedFrame) && IsSameCodeAndRunAndFrame(pausedFrame, frame)) {
        popped = _eventStack.Pop();
        hasPopped = true;

        if (addImplicitReturnAtNextResume) {
          _pauseStack.Push(frame.TriggerAt(ExecEvent.Return, pausedFrame.Reference));
        }
      }

      _eventStack.Push(frame);

      return true;
    }

    public bool OnException(ExecFrame frame, out bool hasPopped, out ExecFrame popped) {
      if (ExecEvent.Exception != frame.Event)
        throw new ArgumentException($"{frame} event must be {ExecEvent.Exception}");

      popped = null;
      hasPopped = false;
      _pauseStack.Clear();

      ExecFrame lastEventFrame;
      // An exception already on top makes this one a repeat, so it is ignored and leaves the pause
      // stack empty. Otherwise the exception replaces a pending return or an event from the same
      // code and run.
      if (TryPeek(out lastEventFrame)) {
        if (lastEventFrame.Event == ExecEvent.Exception)
          return false;

        if (lastEventFrame.Event == ExecEvent.Return || IsSameCodeAndRun(lastEventFrame, frame)) {
          popped = _eventStack.Pop();
          hasPopped = true;
        }
      }

      _pauseStack.Push(frame);
      _eventStack.Push(frame);

      return true;
    }

    public bool OnReturn(ExecFrame frame, out bool hasPopped, out ExecFrame popped) {
      popped = null;
      hasPopped = false;

      if (ExecEvent.Return != frame.Event)
        throw new ArgumentException($"{frame} event must be {ExecEvent.Return}");

      if (EventDepth == 0)
        return false;

      _pauseStack.Clear();

      ExecFrame topEventFrame;
      if (TryPeek(out topEventFrame)) {
        // While an exception is on top, the return is queued as a pause frame but not stacked, so
        // the exception stays the top event.
        if (topEventFrame.Event == ExecEvent.Exception) {
          _pauseStack.Push(frame);
          return false;
        }

        // A previous return on top is dropped, and then the caller's entry below it is replaced if
        // it comes from the same context, thread and code URI.
        if (topEventFrame.Event == ExecEvent.Return) {
          _eventStack.Pop();
        }
      }

      ExecFrame lastEventFrame;
      if (TryPeek(out lastEventFrame) && IsSameCodeAndRun(lastEventFrame, frame)) {
        popped = _eventStack.Pop();
        hasPopped = true;
      }

      _pauseStack.Push(frame);
      _eventStack.Push(frame);

      return true;
    }

    private bool TryPopReturnOrExceptionFrame(out ExecFrame poped) {
      if (TryPeek(out poped)) {
        if (poped.Event == ExecEvent.Exception || poped.Event == ExecEvent.Return) {
          _eventStack.Pop();
          return true;
        }
      }

      return false;
    }

    private static bool IsSameCodeAndRun(ExecFrame existing, ExecFrame frame) {
      return existing.ContextId == frame.ContextId && existing.ThreadId == frame.ThreadId && existing.Reference.Uri == frame.Reference.Uri;
    }

    private static bool IsSameCodeAndRunAndFrame(ExecFrame existing, ExecFrame frame) {
      return IsSameCodeAndRun(existing, frame) && existing.FrameId == frame.FrameId;
    }

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

    public IEnumerator<ExecFrame> GetEnumerator() {
      return _eventStack.GetEnumerator();
    }
  }

}
