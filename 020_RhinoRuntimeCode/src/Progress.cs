/*
 * Defines progress reporting: a state holding a value and a message, and a status with a phase,
 * readiness and error flags, and blocking or async waits. It also defines a query that waits for a
 * choice, answered by a synchronous or asynchronous responder.
 */
using System;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code
{
  public delegate void LibraryEventHandler(ILibrary library);

  public interface IProgressQuery
    : IProgressState
  {
    bool IsWaiting { get; }
    IProgressQueryChoice GetPreferredChoice();

    void Wait();
    void Continue();
    void Continue(IProgressQueryChoice choice);
  }

  public interface IProgressQueryChoice
  {
    bool HasChoice { get; }
  }
  public interface IProgressQueryResponder
  {
    IProgressQueryChoice QueryChoice(IProgressQuery query);
  }
  public interface IProgressQueryResponderAsync
  {
    Task<IProgressQueryChoice> QueryChoiceAsync(IProgressQuery query);
  }

  public interface IProgressState
  {
    float Value { get; }
    string Message { get; }
  }

  public interface IProgressStatus
  {
    IProgressState Progress { get; }

    ProgressPhase GetPhase();
    bool IsWaiting { get; }
    bool IsReady { get; }
    bool IsErrored { get; }
    bool IsComplete { get; }
    bool WaitReady();
    Task<bool> WaitReadyAsync();
  }

  /// <summary>
  /// InProgress is the zero value and the default of an uninitialized field.
  /// </summary>
  public enum ProgressPhase
  {
    InProgress,
    InQuery,
    CompleteAndReady,
    CompleteAndErrored
  }
}
