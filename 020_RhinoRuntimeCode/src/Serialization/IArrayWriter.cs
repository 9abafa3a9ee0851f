using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Writes arrays of serializable items; dispose it when done.
/// </summary>
public interface
    IArrayWriter<T>
    : IDisposable
    where T : ISerializable
{
    /// <summary>
    /// Writes an array of <see cref="T"/>.
    /// </summary>
    void WriteArray(IEnumerable<T> array);
}
