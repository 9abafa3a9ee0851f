using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// An abstract range of meausure points.
  /// </summary>
  /// <typeparam name="TMeasurePoint"></typeparam>
  public abstract class MeasureRange<TMeasurePoint> : IMeasureRange, IEnumerable<TMeasurePoint>, IEquatable<IMeasureRange>
    where TMeasurePoint : struct
  {
    /// <summary>
    /// A value of any other type, including null or a boxed struct of a different type, is reported
    /// as not contained, and the typed Contains is never called.
    /// </summary>
    bool IMeasureRange.Contains(object value)
    {
      if (value is TMeasurePoint v)
      {
        return Contains(v);
      }

      return false;
    }

    /// <summary>
    /// Checks if the range contains the value.
    /// </summary>
    /// <param name="value">Input value.</param>
    /// <returns>True if it contains the value, otherwise false.</returns>
    public abstract bool Contains(TMeasurePoint value);

    /// <inheritdoc />
    public abstract bool Equals(IMeasureRange other);

    /// <inheritdoc />
    public abstract IEnumerator<TMeasurePoint> GetEnumerator();

    /// <inheritdoc />
    IEnumerator IEnumerable.GetEnumerator()
    {
      // The non-generic enumerator forwards to the typed one, so implementations supply only one
      // sequence.
      return GetEnumerator();
    }
  }
}
