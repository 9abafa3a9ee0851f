// The index type the compiler needs for from-end indexing (list[^1]) on this framework.
namespace System
{
  internal readonly struct Index
  {
    readonly int _value;

    public Index(int value, bool fromEnd = false)
    {
      if (value < 0) throw new ArgumentOutOfRangeException(nameof(value));
      _value = fromEnd ? ~value : value;
    }

    public bool IsFromEnd => _value < 0;
    public int Value => _value < 0 ? ~_value : _value;

    public int GetOffset(int length) => IsFromEnd ? length - Value : Value;

    public static implicit operator Index(int value) => new Index(value);
  }
}
