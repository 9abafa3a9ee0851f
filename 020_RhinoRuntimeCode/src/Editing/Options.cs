using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Edit context diagnose options.
  /// </summary>
  public struct EditContextDiagnoseOptions : IEquatable<EditContextDiagnoseOptions>, ISerializable
  {
    /// <summary>
    /// Gets an empty instance of <see cref="EditContextDiagnoseOptions"/>.
    /// </summary>
    public static EditContextDiagnoseOptions Empty => new();

    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="options"></param>
    public EditContextDiagnoseOptions(EditContextDiagnoseOptions options) { }

    #region Equality Members
    /// <summary>
    /// Compares to instances of this class based on Hashcodes.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static bool operator ==(EditContextDiagnoseOptions l, EditContextDiagnoseOptions r) => l.Equals(r);
    /// <summary>
    /// Compares to instances of this class based on Hashcodes.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static bool operator !=(EditContextDiagnoseOptions l, EditContextDiagnoseOptions r) => !l.Equals(r);

    /// <summary>
    /// Combines to options together as entries from the left take precedence.
    /// </summary>
    /// <param name="l">Left</param>
    /// <param name="r">Right</param>
    /// <returns>Combined options</returns>
    public static EditContextDiagnoseOptions operator +(EditContextDiagnoseOptions l, EditContextDiagnoseOptions r) => l | r;
    /// <summary>
    /// Removes options from another. If any matches from the left exist on the right, they are removed.
    /// </summary>
    /// <param name="_1">Left hand side.</param>
    /// <param name="_2">Right hand side</param>
    /// <returns></returns>
    public static EditContextDiagnoseOptions operator -(EditContextDiagnoseOptions _1, EditContextDiagnoseOptions _2) => default;
    /// <summary>
    /// Only keeps the common options.
    /// </summary>
    /// <param name="_1">Left hand side</param>
    /// <param name="_2">Right hand side</param>
    /// <returns></returns>
    public static EditContextDiagnoseOptions operator &(EditContextDiagnoseOptions _1, EditContextDiagnoseOptions _2) => default;
    /// <summary>
    /// Combines by only keeping distinct values.
    /// </summary>
    /// <param name="_1">Left hand side</param>
    /// <param name="_2">Right hand side</param>
    /// <returns></returns>
    public static EditContextDiagnoseOptions operator |(EditContextDiagnoseOptions _1, EditContextDiagnoseOptions _2) => default;

    /// <inheritdoc />
    public bool Equals(EditContextDiagnoseOptions c) => true;
    /// <inheritdoc />
    public override bool Equals(object obj) => obj is EditContextDiagnoseOptions c && Equals(c);
    /// <inheritdoc />
    public override int GetHashCode() => base.GetHashCode();
    #endregion

    #region ISerializable
    /// <inheritdoc />
    public void Read(IReader reader) { }
    /// <inheritdoc />
    public void Write(IWriter writer) { }
    #endregion
  }

  /// <summary>
  /// Edit context Format options.
  /// </summary>
  public struct EditContextFormatOptions : IEquatable<EditContextFormatOptions>, ISerializable
  {
    /// <summary>
    /// Gets an empty instance of <see cref="EditContextFormatOptions"/>.
    /// </summary>
    public static EditContextFormatOptions Empty => new();

    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="options"></param>
    public EditContextFormatOptions(EditContextFormatOptions options)
    {
      // Copies all five nullable entries, including nulls, so unset entries stay unset.
      TabSize = options.TabSize;
      IndentWithSpaces = options.IndentWithSpaces;
      TrailingWhitespace = options.TrailingWhitespace;
      InsertFinalNewline = options.InsertFinalNewline;
      TrimFinalNewline = options.TrimFinalNewline;
    }

    #region Properties
    /// <summary>
    /// Gets or sets the tab size.
    /// </summary>
    public uint? TabSize { get; set; }
    /// <summary>
    /// Gets or sets the flag to indent with spaces.
    /// </summary>
    public bool? IndentWithSpaces { get; set; }
    /// <summary>
    /// Gets or sets the flag to trim trailing white spaces.
    /// </summary>
    public bool? TrailingWhitespace { get; set; }
    /// <summary>
    /// Gets or sets the flag to insert a final new line.
    /// </summary>
    public bool? InsertFinalNewline { get; set; }
    /// <summary>
    /// Gets or sets the flag to trim final new lines.
    /// </summary>
    public bool? TrimFinalNewline { get; set; }
    #endregion

    #region Equality Members
    /// <summary>
    /// Compares to instances of this class member by member.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static bool operator ==(EditContextFormatOptions l, EditContextFormatOptions r) => l.Equals(r);
    /// <summary>
    /// Compares to instances of this class member by member.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static bool operator !=(EditContextFormatOptions l, EditContextFormatOptions r) => !l.Equals(r);

    /// <summary>
    /// Combines to options together as entries from the left take precedence.
    /// </summary>
    /// <param name="l">Left</param>
    /// <param name="r">Right</param>
    /// <returns>Combined options</returns>
    public static EditContextFormatOptions operator +(EditContextFormatOptions l, EditContextFormatOptions r) => l | r;
    /// <summary>
    /// Removes options from another. If any matches from the left exist on the right, they are removed.
    /// </summary>
    /// <param name="l">Left hand side.</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static EditContextFormatOptions operator -(EditContextFormatOptions l, EditContextFormatOptions r) => new()
    {
      TabSize = r.TabSize == l.TabSize ? null : l.TabSize,
      IndentWithSpaces = r.IndentWithSpaces == l.IndentWithSpaces ? null : l.IndentWithSpaces,
      TrailingWhitespace = r.TrailingWhitespace == l.TrailingWhitespace ? null : l.TrailingWhitespace,
      InsertFinalNewline = r.InsertFinalNewline == l.InsertFinalNewline ? null : l.InsertFinalNewline,
      TrimFinalNewline = r.TrimFinalNewline == l.TrimFinalNewline ? null : l.TrimFinalNewline
    };
    /// <summary>
    /// Only keeps the common options.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static EditContextFormatOptions operator &(EditContextFormatOptions l, EditContextFormatOptions r) => new()
    {
      TabSize = r.TabSize == l.TabSize ? l.TabSize : null,
      IndentWithSpaces = r.IndentWithSpaces == l.IndentWithSpaces ? l.IndentWithSpaces : null,
      TrailingWhitespace = r.TrailingWhitespace == l.TrailingWhitespace ? l.TrailingWhitespace : null,
      InsertFinalNewline = r.InsertFinalNewline == l.InsertFinalNewline ? l.InsertFinalNewline : null,
      TrimFinalNewline = r.TrimFinalNewline == l.TrimFinalNewline ? l.TrimFinalNewline : null
    };
    /// <summary>
    /// Combines by only keeping distinct values of the right.
    /// </summary>
    /// <param name="l">Left hand side</param>
    /// <param name="r">Right hand side</param>
    /// <returns></returns>
    public static EditContextFormatOptions operator |(EditContextFormatOptions l, EditContextFormatOptions r) => new()
    {
      TabSize = r.TabSize != null ? r.TabSize : l.TabSize,
      IndentWithSpaces = r.IndentWithSpaces != null ? r.IndentWithSpaces : l.IndentWithSpaces,
      TrailingWhitespace = r.TrailingWhitespace != null ? r.TrailingWhitespace : l.TrailingWhitespace,
      InsertFinalNewline = r.InsertFinalNewline != null ? r.InsertFinalNewline : l.InsertFinalNewline,
      TrimFinalNewline = r.TrimFinalNewline != null ? r.TrimFinalNewline : l.TrimFinalNewline
    };

    /// <inheritdoc />
    public bool Equals(EditContextFormatOptions other) => TabSize == other.TabSize && IndentWithSpaces == other.IndentWithSpaces && TrailingWhitespace == other.TrailingWhitespace && InsertFinalNewline == other.InsertFinalNewline && TrimFinalNewline == other.TrimFinalNewline;

    /// <inheritdoc />
    public override bool Equals(object obj) => obj is EditContextFormatOptions c && Equals(c);

    /// <inheritdoc />
    public override int GetHashCode() => (((((unchecked((17 * 23) + TabSize.GetHashCode()) * 23) + (IndentWithSpaces.HasValue ? IndentWithSpaces.Value.GetHashCode() : -1)) * 23) + (TrailingWhitespace.HasValue ? TrailingWhitespace.Value.GetHashCode() : -1)) * 23 + (InsertFinalNewline.HasValue ? InsertFinalNewline.Value.GetHashCode() : -1)) * 23 + (TrimFinalNewline.HasValue ? TrimFinalNewline.Value.GetHashCode() : -1);
    #endregion

    #region ISerializable
    /// <inheritdoc />
    public void Read(IReader reader)
    {
      // Only keys present in the reader are applied; missing keys keep current values, so reading
      // into an existing instance merges.
      if (reader.TryReadUInt32("tabSize", out var tabSize)) TabSize = tabSize;
      if (reader.TryReadBoolean("insertSpaces", out var indentWithSpaces)) IndentWithSpaces = indentWithSpaces;
      if (reader.TryReadBoolean("trimTrailingWhitespace", out var trailingWhiteSpace)) TrailingWhitespace = trailingWhiteSpace;
      if (reader.TryReadBoolean("insertFinalNewline", out var insertFinalNewline)) InsertFinalNewline = insertFinalNewline;
      if (reader.TryReadBoolean("trimFinalNewlines", out var trimFinalNewline)) TrimFinalNewline = trimFinalNewline;
    }

    /// <inheritdoc />
    public void Write(IWriter writer)
    {
      // Unset entries are not written, so a round trip keeps them unset instead of storing
      // defaults.
      if (TabSize.HasValue) writer.WriteUInt32("tabSize", TabSize.Value);
      if (IndentWithSpaces.HasValue) writer.WriteBoolean("insertSpaces", IndentWithSpaces.Value);
      if (TrailingWhitespace.HasValue) writer.WriteBoolean("trimTrailingWhitespace", TrailingWhitespace.Value);
      if (InsertFinalNewline.HasValue) writer.WriteBoolean("insertFinalNewline", InsertFinalNewline.Value);
      if (TrimFinalNewline.HasValue) writer.WriteBoolean("trimFinalNewlines", TrimFinalNewline.Value);
    }
    #endregion
  }
}
