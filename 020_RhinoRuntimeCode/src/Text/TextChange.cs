/*
 * Immutable result of a text update: Success means the text was replaced, and Transformed means a
 * transform also rewrote it. The three shared instances cover every combination the constructor
 * can produce.
 */
using System;

namespace Rhino.Runtime.Code.Text
{
  public class TextChange: IEquatable<TextChange>

  {
    #region Instances
    public static TextChange NoChange { get; } = new TextChange(false, false);

    public static TextChange TextSet { get; } = new TextChange(true, false);

    public static TextChange TextSetTransformed { get; } = new TextChange(true, true);
    #endregion

    public bool Success { get; }

    public bool Transformed { get; }

    protected TextChange(bool changed, bool transformed)
    {
      Transformed = transformed;
      // OR-ing means the arguments (false, true) yield the same values as TextSetTransformed.
      Success = changed | Transformed; // If transformed is true then so is changed!
    }

    #region IEquatable
    public virtual bool Equals(TextChange other)
    {
      if (ReferenceEquals(other, null)) return false;

      return Success.Equals(other.Success)
        && Transformed.Equals(other.Transformed);
    }

    public override bool Equals(object obj)
    {
      if (ReferenceEquals(obj, null)) return false;

      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as TextChange);
    }

    public override int GetHashCode()
    {
      // Hashing only Success stays consistent with Equals, because equal instances always share
      // Success.
      return Success.GetHashCode();
    }

    #endregion
  }
}
