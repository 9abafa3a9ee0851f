/*
 * A breakpoint tied to a source position, meaning a code URI plus a line and optionally a column,
 * that fires when an execution frame reports exactly that reference. Constructors build the
 * reference from a code object or a URI. With keeps the same position on another code or URI.
 * Equality and hashing follow the reference, so a breakpoint set can swap one instance for
 * another.
 */
using System;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution.Debugging {

  public class CodeReferenceBreakpoint : DebugBreakpoint {

    public CodeReference Reference { get; private set; } = CodeReference.Empty;

    [DataConstructor]
    protected CodeReferenceBreakpoint() {}

    /// <summary>
    /// The ICode overloads read code.Uri directly, so a null code fails on dereference instead of
    /// with the ArgumentNullException that the Uri overloads throw.
    /// </summary>
    public CodeReferenceBreakpoint(ICode code, int lineNo, bool active = true) {
      Reference = new CodeReference(code.Uri, new TextPosition(lineNo));
      IsActive = active;
    }

    public CodeReferenceBreakpoint(ICode code, int lineNo, int columnNo, bool active = true) {
      Reference = new CodeReference(code.Uri, new TextPosition(lineNo, columnNo));
      IsActive = active;
    }

    public CodeReferenceBreakpoint(ICode code, TextPosition position, bool active = true) {
      Reference = new CodeReference(code.Uri, position);
      IsActive = active;
    }

    public CodeReferenceBreakpoint(Uri uri, int lineNo, bool active = true) {
      if (uri == null)
        throw new ArgumentNullException("uri");

      Reference = new CodeReference(uri, new TextPosition(lineNo));
      IsActive = active;
    }

    public CodeReferenceBreakpoint(Uri uri, int lineNo, int columnNo, bool active = true) {
      if (uri == null)
        throw new ArgumentNullException("uri");

      Reference = new CodeReference(uri, new TextPosition(lineNo, columnNo));
      IsActive = active;
    }

    public CodeReferenceBreakpoint(Uri uri, TextPosition position, bool active = true) {
      if (uri == null)
        throw new ArgumentNullException("uri");

      Reference = new CodeReference(uri, position);
      IsActive = active;
    }

    public CodeReferenceBreakpoint(CodeReference reference, bool active = true) {
      Reference = reference;
      IsActive = active;
    }

    /// <summary>
    /// Returns a new breakpoint with this position and active state and leaves this instance
    /// unchanged. DebugBreakpointSet.UpdateReferences relies on this when it removes the old entry
    /// and adds the new one.
    /// </summary>
    public CodeReferenceBreakpoint With(ICode code) {
      return new CodeReferenceBreakpoint(code, Reference.Position, IsActive);
    }

    public CodeReferenceBreakpoint With(Uri uri) {
      return new CodeReferenceBreakpoint(uri, Reference.Position, IsActive);
    }

    /// <summary>
    /// The whole reference is compared with the frame's for any event kind, unlike
    /// CodeFrameBreakpoint, which also needs a call event.
    /// </summary>
    public override bool Matches(ExecFrame frame) {
      return Reference.Equals(frame.Reference);
    }

    public override bool Equals(DebugBreakpoint other) {
      var breakpoint = other as CodeReferenceBreakpoint;
      return breakpoint != null && Reference.Equals(breakpoint.Reference);
    }

    public override int GetHashCode() {
      return Reference.GetHashCode();
    }

    public override void Read(IReader reader) {
      base.Read(reader);

      CodeReference reference;
      if (reader.TryRead("reference", out reference))
        Reference = reference;
    }

    public override void Write(IWriter writer) {
      base.Write(writer);

      if (Reference != CodeReference.Empty)
        writer.Write("reference", Reference);
    }
  }
}
