using System;

using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Partial editor look in which every property is nullable and null means "not set", so themes
  /// can be layered. The operators work property by property. | and + let the non-null values of r
  /// win. - clears the values that are equal in both, and &amp; keeps only those. Two nulls count
  /// as equal. Example: l has Font A and ErrorLine B, r has only Font A. Then l - r leaves only
  /// ErrorLine B, l &amp; r leaves only Font A, and l | r has both.
  /// </summary>
  public struct EditorTheme : IEquatable<EditorTheme>, ISerializable
  {
    /// <summary>
    /// <see cref="Rhino.Runtime.Code.Editing.EditorTheme"/> with all properties set to null.
    /// </summary>
    public static EditorTheme Empty => new EditorTheme();

    /// <summary>
    /// Gets or sets the <see cref="Rhino.Runtime.Code.Display.Appearance"/>.
    /// </summary>
    public Appearance? Appearance { get; set; } = default;

    /// <summary>
    /// Gets or sets the <see cref="Rhino.Runtime.Code.Display.Font"/>.
    /// </summary>
    public Font? Font { get; set; } = default;

    /// <summary>
    /// Gets or sets the read only background <see cref="Rhino.Runtime.Code.Display.Color"/>.
    /// </summary>
    public Color? BackgroundReadOnly { get; set; } = default;

    /// <summary>
    /// Gets or sets the error message <see cref="Rhino.Runtime.Code.Display.Color"/>.
    /// </summary>
    public Color? ErrorMessage { get; set; } = default;

    /// <summary>
    /// Gets or sets the error marker <see cref="Rhino.Runtime.Code.Display.Color"/>.
    /// </summary>
    public Color? ErrorMarker { get; set; } = default;

    /// <summary>
    /// Gets or sets the error line <see cref="Rhino.Runtime.Code.Display.Color"/>.
    /// </summary>
    public Color? ErrorLine { get; set; } = default;

    /// <summary>
    /// Initializes a new instance of the of the <see cref="EditorTheme"/> structure based on the <paramref name="theme"/>.
    /// </summary>
    public EditorTheme(EditorTheme theme)
    {
      // Copies every property. A new property must also be added here, in each operator, and in
      // Equals, Read and Write.
      this.Appearance = theme.Appearance;
      this.Font = theme.Font;
      this.BackgroundReadOnly = theme.BackgroundReadOnly;
      this.ErrorMessage = theme.ErrorMessage;
      this.ErrorMarker = theme.ErrorMarker;
      this.ErrorLine = theme.ErrorLine;
    }
    #region operators
    /// <summary>
    /// Equals method based on <see cref="Structures.IEquatable{T}"/>.
    /// </summary>
    public static bool operator ==(EditorTheme l, EditorTheme r) => l.Equals(r);
    /// <summary>
    /// ! Equals method based on <see cref="Structures.IEquatable{T}"/>.
    /// </summary>
    public static bool operator !=(EditorTheme l, EditorTheme r) => !l.Equals(r);
    /// <summary>
    /// Or operator that will return all properties from r that are not null, then gets all properties from l that are not in r and returns the object result.
    /// </summary>
    public static EditorTheme operator +(EditorTheme l, EditorTheme r) => l | r;
    /// <summary>
    /// Replaces any properties from l that match r with null and returns the object result.
    /// </summary>
    public static EditorTheme operator -(EditorTheme l, EditorTheme r) => new EditorTheme()
    {
      Appearance = r.Appearance == l.Appearance ? default : l.Appearance,
      Font = r.Font == l.Font ? default : l.Font,
      BackgroundReadOnly = r.BackgroundReadOnly == l.BackgroundReadOnly ? default : l.BackgroundReadOnly,
      ErrorMessage = r.ErrorMessage == l.ErrorMessage ? default : l.ErrorMessage,
      ErrorMarker = r.ErrorMarker == l.ErrorMarker ? default : l.ErrorMarker,
      ErrorLine = r.ErrorLine == l.ErrorLine ? default : l.ErrorLine,
    };
    /// <summary>
    /// Keeps the properties from l that match r, sets all other properties to null and returns the object result.
    /// </summary>
    public static EditorTheme operator &(EditorTheme l, EditorTheme r) => new EditorTheme()
    {
      Appearance = r.Appearance == l.Appearance ? l.Appearance : default,
      Font = r.Font == l.Font ? l.Font : default,
      BackgroundReadOnly = r.BackgroundReadOnly == l.BackgroundReadOnly ? l.BackgroundReadOnly : default,
      ErrorMessage = r.ErrorMessage == l.ErrorMessage ? l.ErrorMessage : default,
      ErrorMarker = r.ErrorMarker == l.ErrorMarker ? l.ErrorMarker : default,
      ErrorLine = r.ErrorLine == l.ErrorLine ? l.ErrorLine : default,
    };
    /// <summary>
    /// Takes all properties from r that are not null and sets those properties in l.
    /// </summary>
    public static EditorTheme operator |(EditorTheme l, EditorTheme r) => new EditorTheme()
    {
      Appearance = r.Appearance ?? l.Appearance,
      Font = r.Font ?? l.Font,
      BackgroundReadOnly = r.BackgroundReadOnly ?? l.BackgroundReadOnly,
      ErrorMessage = r.ErrorMessage ?? l.ErrorMessage,
      ErrorMarker = r.ErrorMarker ?? l.ErrorMarker,
      ErrorLine = r.ErrorLine ?? l.ErrorLine,
    };
    /// <summary>
    /// Takes all properties from r that are not null and sets those properties in l.
    /// </summary>
    public static EditorTheme operator ^(EditorTheme l, EditorTheme r) => new EditorTheme()
    {
      Appearance = r.Appearance ?? l.Appearance,
      Font = r.Font ?? l.Font,
      BackgroundReadOnly = r.BackgroundReadOnly ?? l.BackgroundReadOnly,
      ErrorMessage = r.ErrorMessage ?? l.ErrorMessage,
      ErrorMarker = r.ErrorMarker ?? l.ErrorMarker,
      ErrorLine = r.ErrorLine ?? l.ErrorLine,
    };
    #endregion operators

    /// <summary>
    /// Determines if this instance and another specified <see cref="Rhino.Runtime.Code.Editing.EditorTheme"/> object have the same value
    /// </summary>
    public readonly bool Equals(EditorTheme other) =>
        this.Appearance == other.Appearance &&
        this.Font == other.Font &&
        this.BackgroundReadOnly == other.BackgroundReadOnly &&
        this.ErrorMessage == other.ErrorMessage &&
        this.ErrorMarker == other.ErrorMarker &&
        this.ErrorLine == other.ErrorLine;

    /// <summary>
    /// Any object that is not an EditorTheme, including null, is unequal.
    /// </summary>
    public override readonly bool Equals(object obj) => obj is EditorTheme other && this.Equals(other);

    /// <summary>
    /// Returns the hash code for this instance.
    /// </summary>
    public override readonly int GetHashCode() => this.Appearance.GetHashCode();

    #region IO
    /// <summary>
    /// Only keys present in the reader are applied. Missing keys leave the current value, so
    /// reading onto an existing theme overlays it.
    /// </summary>
    public void Read(IReader reader)
    {
      // Both "appearance" and "theme" are accepted, with "appearance" checked first. Write emits
      // "theme", which the second lookup picks up.
      if (reader.TryReadEnum<Appearance>("appearance", out Appearance appearance) || reader.TryReadEnum<Appearance>("theme", out appearance)) this.Appearance = appearance;
      if (reader.TryRead<Font>("font", out Font font)) this.Font = font;
      if (reader.TryRead<Color>("bgReadOnly", out Color bgReadOnly)) this.BackgroundReadOnly = bgReadOnly;
      if (reader.TryRead<Color>("errorMessage", out Color errorMessage)) this.ErrorMessage = errorMessage;
      if (reader.TryRead<Color>("errorMarker", out Color errorMarker)) this.ErrorMarker = errorMarker;
      if (reader.TryRead<Color>("errorLine", out Color errorLine)) this.ErrorLine = errorLine;
    }

    /// <summary>
    /// Null properties are skipped, so their keys are absent and a later Read leaves those values
    /// untouched.
    /// </summary>
    public readonly void Write(IWriter writer)
    {
      if (this.Appearance.HasValue) writer.WriteEnum("theme", this.Appearance.Value);
      if (this.Font.HasValue) writer.Write("font", this.Font.Value);
      if (this.BackgroundReadOnly.HasValue) writer.Write("bgReadOnly", this.BackgroundReadOnly.Value);
      if (this.ErrorMessage.HasValue) writer.Write("errorMessage", this.ErrorMessage.Value);
      if (this.ErrorMarker.HasValue) writer.Write("errorMarker", this.ErrorMarker.Value);
      if (this.ErrorLine.HasValue) writer.Write("errorLine", this.ErrorLine.Value);
    }
    #endregion IO
  }
}
