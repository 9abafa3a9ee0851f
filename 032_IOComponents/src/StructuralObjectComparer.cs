using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

using Grasshopper.Kernel.Types;

namespace IOComponents
{
  /// <summary>
  /// Compares values of any kind, as the filter, sort and group components do: null sorts first,
  /// goo is compared by its script value, numbers by value whatever their type, sequences item by
  /// item, other comparable values through their own comparison, and the rest by their text.
  /// </summary>
  sealed class StructuralObjectComparer : IComparer<object>, IEqualityComparer<object>, IComparer, IEqualityComparer
  {
    public static readonly StructuralObjectComparer Instance = new StructuralObjectComparer();

    StructuralObjectComparer() { }

    static object Unwrap(object value) => value is IGH_Goo goo ? goo.ScriptVariable() : value;

    static bool IsNumber(object value) => value is byte || value is sbyte || value is short || value is ushort ||
      value is int || value is uint || value is long || value is ulong || value is float || value is double || value is decimal;

    public int Compare(object x, object y)
    {
      x = Unwrap(x);
      y = Unwrap(y);

      if (x is null) return y is null ? 0 : -1;
      if (y is null) return 1;

      if (IsNumber(x) && IsNumber(y))
        return Convert.ToDouble(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(y, CultureInfo.InvariantCulture));

      if (x is string sx && y is string sy)
        return string.CompareOrdinal(sx, sy);

      if (!(x is string) && !(y is string) && x is IEnumerable ex && y is IEnumerable ey)
      {
        var ix = ex.GetEnumerator();
        var iy = ey.GetEnumerator();
        while (true)
        {
          bool nx = ix.MoveNext(), ny = iy.MoveNext();
          if (!nx || !ny) return nx == ny ? 0 : (nx ? 1 : -1);
          int c = Compare(ix.Current, iy.Current);
          if (c != 0) return c;
        }
      }

      if (x.GetType() == y.GetType() && x is IComparable cx)
        return cx.CompareTo(y);

      if (x.Equals(y)) return 0;
      return string.CompareOrdinal(Convert.ToString(x, CultureInfo.InvariantCulture), Convert.ToString(y, CultureInfo.InvariantCulture));
    }

    public new bool Equals(object x, object y) => Compare(x, y) == 0;

    public int GetHashCode(object obj)
    {
      obj = Unwrap(obj);
      if (obj is null) return 0;
      if (IsNumber(obj)) return Convert.ToDouble(obj, CultureInfo.InvariantCulture).GetHashCode();
      if (!(obj is string) && obj is IEnumerable items)
      {
        int hash = 17;
        foreach (var item in items) hash = unchecked(hash * 31 + GetHashCode(item));
        return hash;
      }
      // Values that compare equal through their text must hash alike, so the text is hashed.
      return Convert.ToString(obj, CultureInfo.InvariantCulture)?.GetHashCode() ?? 0;
    }
  }
}
