using System;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Represents the <see cref="TextSize.Height"/> and <see cref="TextSize.Width"/> of a block of text.
  /// </summary>
  public class TextSize : IEquatable<TextSize>
  {
    /// <summary>
    /// Gets the empty size.
    /// </summary>
    public static TextSize Zero { get; } = new TextSize();

    /// <summary>
    /// Gets the number of lines in the block of text.
    /// </summary>
    public int Height { get; protected set; }
    /// <summary>
    /// Gets the number of characters in the block of text.
    /// </summary>
    public int Width { get; protected set; }

    protected TextSize() { }

    /// <summary>
    /// Initialization constructor.
    /// </summary>
    /// <param name="height"></param>
    /// <param name="width"></param>
    public TextSize(int height, int width)
    {
      Height = height;
      Width = width;
    }


    #region Equality operators
    public static bool operator >(TextSize l, TextSize r)
    {
      // The comparison is per component and both dimensions must agree, so (2,5) and (3,4) are
      // neither greater, less nor equal. A null operand makes these false.
      return l is object && r is object &&
             l.Height > r.Height && l.Width > r.Width;
    }
    public static bool operator >=(TextSize l, TextSize r)
    {
      return l is object && r is object &&
             l.Height >= r.Height && l.Width >= r.Width;
    }
    public static bool operator <(TextSize l, TextSize r)
    {
      return l is object && r is object &&
             l.Height < r.Height && l.Width < r.Width;
    }
    public static bool operator <=(TextSize l, TextSize r)
    {
      return l is object && r is object &&
             l.Height <= r.Height && l.Width <= r.Width;
    }

    public static bool operator ==(TextSize l, TextSize r)
    {
      // "is object" and "is null" test for null without calling the overloaded operators.
      return l is object ? l.Equals(r) : r is null;
    }
    public static bool operator !=(TextSize l, TextSize r)
    {
      return !(l == r);
    }

    public bool Equals(TextSize other)
    {
      if (other is null) { return false; }
      return (Height == other.Height && Width == other.Width);
    }

    public override bool Equals(object obj)
    {
      return obj != null && (ReferenceEquals(this, obj) || Equals(obj as TextSize));
    }
    public override int GetHashCode()
    {
      // Only Height is hashed. Equal sizes always share it, so this agrees with Equals.
      return Height;
    }
    #endregion
  }
}
