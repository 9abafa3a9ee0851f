// Stand-in for the host's undo record scope: begins a record when made and ends it when disposed.
using System;

namespace Rhino
{
  public sealed class RhinoDocUndoRecord : IDisposable
  {
    readonly RhinoDoc m_doc;
    readonly uint m_serial;
    public RhinoDocUndoRecord(RhinoDoc document, string description) { m_doc = document; m_serial = document?.BeginUndoRecord(description) ?? 0; }
    public uint UndoRecordSerialNumber => m_serial;
    public void Dispose() { m_doc?.EndUndoRecord(m_serial); }
  }
}
