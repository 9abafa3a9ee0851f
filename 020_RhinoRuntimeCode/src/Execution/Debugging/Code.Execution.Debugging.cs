/*
 * Defines debugger controls as an execution tracer that can also pause, step, stop and reset, plus
 * the data a debug session records. Each step action can be requested through Proceed with a
 * DebugAction or through a named method. It can also be scoped to the current context, to one
 * ContextIdentity or to many. Events exist for pause, continue, each step, disconnect, stop and
 * reset, and breakpoints and run, context and thread data are read through Breakpoints and
 * Results.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;


#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Execution.Debugging
{
  public delegate void DebugControlsEventHandler(IDebugControls controls);
  public delegate void DebugBreakpointCollectionChangedEventHandler(DebugBreakpointSet breakpoints);

  /// <summary>
  /// Members match the Continue, StepOver, StepIn, StepOut, Disconnect and Stop methods of
  /// IDebugControls, so an action can be passed as data to Proceed.
  /// </summary>
  public enum DebugAction { Continue, StepOver, StepIn, StepOut, Disconnect, Stop }

  public enum DebugControlsState { Debugging, Paused, Stopped, Disconnected }

  public enum DebugPauseOnExceptionPolicy { PauseOnAny, PauseOnUncaught, PauseOnNone }

  /// <summary>
  /// DoNotPause is 0 and therefore the default value.
  /// </summary>
  public enum NextStepKind
  {
    DoNotPause,
    PauseOnNextTrace,
    PauseOnNextBreakpoint,
    PauseOnSameStackLevel,
    PauseOnOutrStackLevel,
    PauseOnInnrStackLevel
  }

  public interface IDebugControls : IExecTracer
  {
    event DebugControlsEventHandler Paused;
    event DebugControlsEventHandler Continued;
    event DebugControlsEventHandler SteppedOver;
    event DebugControlsEventHandler SteppedIn;
    event DebugControlsEventHandler SteppedOut;
    event DebugControlsEventHandler Disconnected;
    event DebugControlsEventHandler Stopped;
    event DebugControlsEventHandler Resetted;

    DebugControlsState State { get; }

    void Proceed(DebugAction action);
    void ProceedWith(DebugAction action, ContextIdentity context);
    void ProceedWith(DebugAction action, IEnumerable<ContextIdentity> contexts);

    void Continue();
    void StepOver();
    void StepIn();
    void StepOut();
    void ContinueWithCurrent();
    void StepOverWithCurrent();
    void StepInWithCurrent();
    void StepOutWithCurrent();

    void ContinueWith(ContextIdentity context);
    void StepOverWith(ContextIdentity context);
    void StepInWith(ContextIdentity context);
    void StepOutWith(ContextIdentity context);

    void ContinueWith(IEnumerable<ContextIdentity> contexts);
    void StepOverWith(IEnumerable<ContextIdentity> contexts);
    void StepInWith(IEnumerable<ContextIdentity> contexts);
    void StepOutWith(IEnumerable<ContextIdentity> contexts);

    void Stop();
    void Disconnect();
    void Reset();

    /// <summary>
    /// The policy property is read-only; change it with SetPauseOnExceptionPolicy or
    /// ResetPauseOnExceptionPolicy, and observe changes through PauseOnExceptionPolicyChanged.
    /// </summary>
    event DebugControlsEventHandler PauseOnExceptionPolicyChanged;
    DebugPauseOnExceptionPolicy PauseOnExceptionPolicy { get; }
    void SetPauseOnExceptionPolicy(DebugPauseOnExceptionPolicy policy);
    void ResetPauseOnExceptionPolicy();

    DebugBreakpointSet Breakpoints { get; }
    IDebugData Results { get; }
  }
  /// <summary>
  /// Context and thread queries come with and without an int run argument, and GetThreads can
  /// narrow to one run and one context.
  /// </summary>
  public interface IDebugData : IExecTracerResults
  {
    int GetRunCount();
    int ContextCount { get; }
    ContextIdentity CurrentContext { get; }
    ContextIdentity GetLastContext();
    ContextIdentity GetLastContext(int run);
    IEnumerable<ContextIdentity> GetContexts();
    IEnumerable<ContextIdentity> GetContexts(int run);
    bool IsRunning(ContextIdentity contextId);

    int ThreadCount { get; }
    ExecThread CurrentThread { get;  }
    IEnumerable<ExecThread> GetThreads();
    IEnumerable<ExecThread> GetThreads(int run);
    IEnumerable<ExecThread> GetThreads(int run, ContextIdentity contextId);
    IEnumerable<ExecThread> GetErroredThreads(ContextIdentity contextId);
  }
}
#pragma warning restore CS1591, CS1572, CS1573
