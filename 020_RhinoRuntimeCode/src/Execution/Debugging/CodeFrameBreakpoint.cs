/*
 * A breakpoint that fires on entry to one frame, chosen by frame id rather than by source
 * position, and that saves and restores that id by name through the serialization reader and
 * writer.
 */
using System;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Debugging {
  public class CodeFrameBreakpoint : DebugBreakpoint {

    public ExecFrameId FrameId { get; private set; } = ExecFrameId.Empty;

    [DataConstructor]
    protected CodeFrameBreakpoint() { }

    public CodeFrameBreakpoint(ExecFrameId frameId) {
      if (frameId == null)
        throw new ArgumentNullException("frameId");

      FrameId = frameId;
    }

    /// <summary>
    /// Only call events match, so line, return or exception events inside the same frame never
    /// trigger this breakpoint.
    /// </summary>
    public override bool Matches(ExecFrame other) {
      return ExecEvent.Call == other.Event && FrameId.Equals(other.FrameId);
    }

    /// <summary>
    /// Two frame breakpoints are equal when their frame ids are equal; IsActive and other base
    /// state are not compared, and GetHashCode uses the same id.
    /// </summary>
    public override bool Equals(DebugBreakpoint other) {
      var breakpoint = other as CodeFrameBreakpoint;
      return breakpoint != null && FrameId.Equals(breakpoint.FrameId);
    }

    public override int GetHashCode() {
      return FrameId.GetHashCode();
    }

    public override string ToString() {
      return FrameId.Name;
    }

    public override void Read(IReader reader) {
      base.Read(reader);

      string name;
      if (reader.TryReadString("frameId", out name))
        FrameId = new ExecFrameId(name);
    }

    public override void Write(IWriter writer) {
      base.Write(writer);

      // An empty id is not written, and Read then leaves FrameId at Empty because the key is
      // missing.
      if (FrameId != ExecFrameId.Empty)
        writer.WriteString("frameId", FrameId.Name);
    }
  }

}
