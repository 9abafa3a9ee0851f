using System;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Reads arrays of serializable items; dispose it when done.
/// </summary>
public interface
    IArrayReader<T>
    :
        IDisposable
    where T : ISerializable
{
    /// <summary>
    /// Reads an optional array of a <see cref="ISerializable"/> type.
    /// </summary>
    bool TryReadArray([NotNullWhen(true)] out T[]? array);

    /// <summary>
    /// Reads a required array of a <see cref="ISerializable"/> type.
    /// </summary>
    T[] ReadArray();
}
