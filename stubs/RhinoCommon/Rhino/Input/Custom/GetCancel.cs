// Stand-in for the host's "wait for a task, Esc cancels" getter: nobody presses Esc here, so it
// waits for the task, running what the task queues for the user-interface thread, and reports its outcome.
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Input.Custom
{
  public class GetCancel : GetBaseClass
  {
    readonly CancellationTokenSource m_source = new CancellationTokenSource();
    public GetCancel() { Progress = new Progress<double>(p => ProgressValue = p); }
    public CancellationToken Token => m_source.Token;
    public IProgress<double> Progress { get; }
    public double ProgressValue { get; private set; }
    public bool ProgressReporting { get; set; }
    public string ProgressMessage { get; set; }
    public Commands.Result Wait(Task task, RhinoDoc doc)
    {
      try { while (!task.Wait(10)) RhinoApp.Wait(); RhinoApp.Wait(); }
      catch (AggregateException ex) when (ex.InnerException is OperationCanceledException) { ForceResult(GetResult.Cancel); return Commands.Result.Cancel; }
      catch (AggregateException) { ForceResult(GetResult.Cancel); return Commands.Result.Failure; }
      if (task.IsCanceled) { ForceResult(GetResult.Cancel); return Commands.Result.Cancel; }
      ForceResult(GetResult.NoResult);
      return Commands.Result.Success;
    }
    public event EventHandler<TaskCompleteEventArgs> TaskCompleted;
    /// <summary>Waits for every task; each one finished is reported through TaskCompleted.</summary>
    public Commands.Result WaitAll(System.Collections.Generic.IEnumerable<Task> tasks, RhinoDoc doc)
    {
      var rc = Commands.Result.Success;
      foreach (var task in tasks)
      {
        var r = Wait(task, doc);
        if (r != Commands.Result.Success) { rc = r; continue; }
        TaskCompleted?.Invoke(this, new TaskCompleteEventArgs(task, doc));
      }
      return rc;
    }
    /// <summary>Cancels the task being waited for (its token).</summary>
    public void Cancel() { m_source.Cancel(); }
    public override void Dispose() { m_source.Dispose(); }
  }
}
