using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Reader for a single primitive value; dispose it when done.
/// </summary>
public interface
    IPrimReader<T> :
        IDisposable
{
    /// <summary>
    /// Reads an optional primitive value.
    /// </summary>
    /// <param name="value">
    /// When this method returns, contains the primitive value read
    /// from the reader, if a value is present; otherwise, contains
    /// default value.
    /// </param>
    bool TryRead(out T value);

    /// <summary>
    /// Reads a required primitive value..
    /// </summary>
    /// <exception cref="SerializerException">
    /// The primitive value is missing.
    /// </exception>
    T Read();
}
