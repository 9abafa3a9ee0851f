using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Reader for a single serializable value; dispose it when done.
/// </summary>
public interface
    ISingleReader<T>
    :
        IDisposable
    where T : ISerializable
{
    /// <summary>
    /// Reads an optional <see cref="ISerializable"/> value.
    /// </summary>
    /// <param name="value">
    /// When this method returns, contains the primitive value read
    /// from the reader, if a value is present; otherwise, contains
    /// default value.
    /// </param>
    bool TryRead([NotNullWhen(true)] out T? value);

    /// <summary>
    /// Reads a required <see cref="ISerializable"/> value..
    /// </summary>
    /// <exception cref="SerializerException">
    /// The value is missing.
    /// </exception>
    T Read();
}
