/*
 * Represents one diagnostic with an id, severity, text, optional source reference and optional
 * exception, and converts Roslyn compiler diagnostics into this form. Equality and hashing use the
 * id, severity, message and reference but not the exception. Two diagnostics that differ only in
 * their exception therefore count as one in a hash set. Read and Write serialize the same four
 * fields under named keys and leave the exception out.
 */
using System;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Diagnostics
{
  /// <summary>
  /// One message of a build, a run or a package query: an id (such as RCODE_EXEC03), a severity,
  /// the text, and where it points in the source when it points anywhere.
  /// </summary>
  public class Diagnostic : IEquatable<Diagnostic>, ISerializable
  {
    /// <summary>
    /// Marked for the data serializer; the properties keep their defaults until Read fills them.
    /// </summary>
    [DataConstructor]
    protected Diagnostic() { }

    public Diagnostic(string id, DiagnosticSeverity severity, string message)
    {
      // A null id or message becomes an empty string, so Equals, GetHashCode and ToString can use
      // them without null checks.
      Id = id ?? string.Empty;
      Severity = severity;
      Message = message ?? string.Empty;
    }

    public Diagnostic(string id, DiagnosticSeverity severity, string message, CodeReference reference)
      : this(id, severity, message) => Reference = reference;

    public Diagnostic(string id, DiagnosticSeverity severity, string message, Exception exception)
      : this(id, severity, message) => Exception = exception;

    public Diagnostic(string id, DiagnosticSeverity severity, string message, CodeReference reference, Exception exception)
      : this(id, severity, message, reference) => Exception = exception;

    /// <summary>
    /// Takes id, severity, message and, for a location in source, the place of a compiler
    /// diagnostic.
    /// </summary>
    public Diagnostic(Microsoft.CodeAnalysis.Diagnostic diagnostic)
      : this(diagnostic.Id, ToSeverity(diagnostic.Severity), diagnostic.GetMessage())
    {
      // Only diagnostics located in source get a reference; diagnostics with no location, or one
      // in metadata, keep Reference null.
      if (diagnostic.Location.IsInSource)
        Reference = new CodeReference(diagnostic);
    }

    public string Id { get; private set; } = string.Empty;
    public DiagnosticSeverity Severity { get; private set; } = DiagnosticSeverity.Error;
    public string Message { get; private set; } = string.Empty;
    public CodeReference Reference { get; private set; }
    /// <summary>
    /// A reference without a Uri counts as no reference, so ToString then leaves out the location
    /// prefix.
    /// </summary>
    public bool HasReference => Reference is not null && Reference.Uri is not null;
    public Exception Exception { get; private set; }
    public bool HasException => Exception is not null;

    public static DiagnosticSeverity ToSeverity(Microsoft.CodeAnalysis.DiagnosticSeverity severity)
    {
      switch (severity)
      {
        case Microsoft.CodeAnalysis.DiagnosticSeverity.Error: return DiagnosticSeverity.Error;
        case Microsoft.CodeAnalysis.DiagnosticSeverity.Warning: return DiagnosticSeverity.Warning;
        case Microsoft.CodeAnalysis.DiagnosticSeverity.Info: return DiagnosticSeverity.Info;
        // Roslyn's Hidden severity, and any other value not listed above, maps to Hint.
        default: return DiagnosticSeverity.Hint;
      }
    }

    public bool Equals(Diagnostic other)
    {
      if (other is null) return false;
      if (ReferenceEquals(this, other)) return true;
      // The exception is left out, so the same message raised with different exceptions is one
      // entry in a DiagnosticSet.
      return Id == other.Id
          && Severity == other.Severity
          && Message == other.Message
          && Equals(Reference, other.Reference);
    }

    public override bool Equals(object obj) => Equals(obj as Diagnostic);

    public override int GetHashCode()
    {
      unchecked
      {
        // Combines the fields by multiplying by 31 at each step; unchecked lets the product wrap
        // instead of throwing. A null reference adds 0, which matches Equals treating two null
        // references as equal.
        int hash = Id.GetHashCode();
        hash = hash * 31 + Severity.GetHashCode();
        hash = hash * 31 + Message.GetHashCode();
        return hash * 31 + (Reference?.GetHashCode() ?? 0);
      }
    }

    public override string ToString()
    {
      // For example, severity Error, id RCODE_EXEC03 and message Failed give "error RCODE_EXEC03:
      // Failed", with the reference text and a colon put in front when a reference is present.
      string text = $"{Severity.ToString().ToLowerInvariant()} {Id}: {Message}";
      return HasReference ? $"{Reference}: {text}" : text;
    }

    public void Read(IReader reader)
    {
      Id = reader.ReadString("id");
      Severity = reader.ReadEnum<DiagnosticSeverity>("severity");
      Message = reader.ReadString("message");
      // The reference is optional in the stream, mirroring Write, which omits it when it is null.
      if (reader.TryRead("reference", out CodeReference reference))
        Reference = reference;
    }

    public void Write(IWriter writer)
    {
      writer.WriteString("id", Id);
      writer.WriteEnum("severity", Severity);
      writer.WriteString("message", Message);
      if (Reference is not null)
        writer.Write("reference", Reference);
    }
  }
}
