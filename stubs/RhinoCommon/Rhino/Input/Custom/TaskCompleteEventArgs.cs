// Stand-in for the host's "a task waited for has finished" event data.
using System;
using System.Threading.Tasks;

namespace Rhino.Input.Custom
{
  public class TaskCompleteEventArgs : EventArgs
  {
    internal TaskCompleteEventArgs(Task task, RhinoDoc doc) { Task = task; Document = doc; }
    public Task Task { get; }
    public RhinoDoc Document { get; }
    public RhinoDoc Doc => Document;
    public bool Redraw { get; set; }
  }
}
