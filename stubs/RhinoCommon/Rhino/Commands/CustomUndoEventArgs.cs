// Stand-in for what the host passes to a custom undo handler when its undo (or redo) step runs.
namespace Rhino.Commands
{
  public class CustomUndoEventArgs : System.EventArgs
  {
    internal CustomUndoEventArgs(RhinoDoc doc, string actionDescription, bool createdByRedo, object tag) { Document = doc; ActionDescription = actionDescription; CreatedByRedo = createdByRedo; Tag = tag; }
    public RhinoDoc Document { get; }
    public string ActionDescription { get; }
    public bool CreatedByRedo { get; }
    public object Tag { get; }
    public uint UndoSerialNumber { get; }
  }
}
