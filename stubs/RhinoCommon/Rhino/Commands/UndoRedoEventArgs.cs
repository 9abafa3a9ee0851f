// Stand-in for the host's undo/redo event data.
using System;

namespace Rhino.Commands
{
  public class UndoRedoEventArgs : EventArgs
  {
    internal UndoRedoEventArgs(uint serial, Guid commandId) { UndoSerialNumber = serial; CommandId = commandId; }
    public Guid CommandId { get; }
    public uint DocumentSerialNumber { get; internal set; }
    public uint UndoSerialNumber { get; }
    public bool IsBeginUndo { get; internal set; }
    public bool IsEndUndo { get; internal set; }
    public bool IsBeginRedo { get; internal set; }
    public bool IsEndRedo { get; internal set; }
    public bool IsBeginRecording { get; internal set; }
    public bool IsEndRecording { get; internal set; }
    public bool IsBeforeEndRecording { get; internal set; }
    public bool IsPurgeRecord { get; internal set; }
  }
}
