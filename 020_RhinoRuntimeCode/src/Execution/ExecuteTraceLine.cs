using System;

#pragma warning disable SYSE0002 // Invalid source parameter name
#pragma warning disable SYSTM0003 // Argument out of range

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Represents a line of text in some execution trace, such as traceback information.
  /// </summary>
  public class ExecuteTraceLine
  {
    /// <summary>
    /// Creates a new exception line for an execution trace, such as type information at the end
    /// of traceback information.
    /// </summary>
    /// <param name="text">Full text of origin line that was parsed.</param>
    /// <param name="type">The exception type.</param>
    /// <param name="message">The exception message.</param>
    /// <returns>Read-only trace line.</returns>
    public static ExecuteTraceLine FromException(string text, string type, string message)
    {
      return new ExecuteTraceLine(text, type, message);
    }

    /// <summary>
    /// Creates a new trace line that embeds source code reference as link.
    /// </summary>
    /// <param name="text">Full text of origin line that was parsed.</param>
    /// <param name="frame">The call frame.</param>
    /// <param name="reference">The reference frame.</param>
    /// <param name="core">Whether the code is hidden or user code (false).</param>
    /// <returns>Read-only trace line.</returns>
    public static ExecuteTraceLine FromSourceLink(string text, string frame, CodeReference reference, bool core = false)
    {
      return new ExecuteTraceLine(text, frame, reference, core);
    }

    /// <summary>
    /// Creates a new trace line that embeds visible source code inline.
    /// </summary>
    /// <param name="text">Full text of origin line that was parsed.</param>
    /// <returns>Read-only trace line.</returns>
    public static ExecuteTraceLine FromSource(string text)
    {
      return new ExecuteTraceLine(text, text);
    }

    /// <summary>
    /// Creates a new trace line that is essentially plain text.
    /// </summary>
    /// <param name="text">Full text of origin line that was parsed.</param>
    /// <returns>Read-only trace line.</returns>
    public static ExecuteTraceLine FromText(string text)
    {
      return new ExecuteTraceLine(ExecuteTraceLineKind.Text, text);
    }

    /// <summary>
    /// Gets the kind of line represented. Usually this is exception information or
    /// text, or source code, etc.
    /// </summary>
    public ExecuteTraceLineKind Kind { get; }

    /// <summary>
    /// Gets the text that was parsed as the origin for this trace line.
    /// </summary>
    public string Text { get; }

    /// <summary>
    /// Source link, optional.
    /// </summary>
    protected readonly CodeReference m_sourceLink = CodeReference.Empty;

    /// <summary>
    /// Line data, slot A.
    /// </summary>
    protected readonly string m_slotA = string.Empty;

    /// <summary>
    /// Line data, slot B, optional.
    /// </summary>
    protected readonly string m_slotB = string.Empty;

    /// <summary>
    /// Slot A holds the message and slot B the type, the reverse of the parameter order, so
    /// TryGetException must read them back in the same crossed way.
    /// </summary>
    protected ExecuteTraceLine(string text, string type, string message)
      : this(ExecuteTraceLineKind.Exception, text)
    {
      m_slotA = message;
      m_slotB = type;
    }

    /// <summary>
    /// A core link is stored as SourceLinkCore, which TryGetReference and TryGetFrame do not match,
    /// so core lines never expose their reference or frame through those methods.
    /// </summary>
    protected ExecuteTraceLine(string text, string frame, CodeReference reference, bool core)
      : this(core ? ExecuteTraceLineKind.SourceLinkCore : ExecuteTraceLineKind.SourceLink, text)
    {
      m_sourceLink = reference;
      m_slotA = frame;
    }

    /// <summary>
    /// This constructor always sets Kind to Source and stores the source text in slot A, which
    /// TryGetSource returns; FromSource builds its line through this constructor.
    /// </summary>
    protected ExecuteTraceLine(string text, string source)
      : this(ExecuteTraceLineKind.Source, text)
    {
      m_slotA = source;
    }

    /// <summary>
    /// Text is normalized so it is never null, which lets GetText append every line without a null
    /// check.
    /// </summary>
    protected ExecuteTraceLine(ExecuteTraceLineKind kind, string text)
    {
      Kind = kind;
      Text = text ?? string.Empty;
    }

    public bool TryGetException(out string type, out string message)
    {
      // Outputs are set to null first because every out parameter must be assigned before
      // returning false.
      message = null;
      type = null;

      if (Kind == ExecuteTraceLineKind.Exception)
      {
        message = m_slotA;
        type = m_slotB;
        return true;
      }

      return false;
    }

    public bool TryGetReference(out CodeReference reference)
    {
      reference = null;
      // Only SourceLink matches here; SourceLinkCore lines return false with a null reference.
      if (ExecuteTraceLineKind.SourceLink == Kind)
      {
        reference = m_sourceLink;
        return true;
      }

      return false;
    }

    public bool TryGetFrame(out string frame)
    {
      frame = null;
      // The frame lives in slot A, which other kinds reuse for different data, so the kind check
      // keeps a message or source text from being returned as a frame.
      if (ExecuteTraceLineKind.SourceLink == Kind)
      {
        frame = m_slotA;
        return true;
      }

      return false;
    }

    public bool TryGetSource(out string source)
    {
      source = null;
      if (ExecuteTraceLineKind.Source == Kind)
      {
        source = m_slotA;
        return true;
      }

      return false;
    }

    /// <summary>
    /// Gets an empty value to represent null, etc.
    /// </summary>
    public static ExecuteTraceLine Empty { get; } = new ExecuteTraceLine(ExecuteTraceLineKind.Text, string.Empty);
  }
}
