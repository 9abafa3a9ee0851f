using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Writes a sequence of primitives as an array; dispose it when done.
/// </summary>
public interface
    IPrimArrayWriter<T>
    : IDisposable
{
    /// <summary>
    /// Writes an array of <see cref="T"/>.
    /// </summary>
    void WriteArray(IEnumerable<T> array);
}
