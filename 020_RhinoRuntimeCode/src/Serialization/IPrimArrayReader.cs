using System;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Try variant returns false for an absent array; ReadArray is for arrays that must be present.
/// </summary>
public interface
    IPrimArrayReader<T>
    : IDisposable
{
    /// <summary>
    /// Reads an optional array of a primitive type.
    /// </summary>
    bool TryReadArray([NotNullWhen(true)] out T[]? array);

    /// <summary>
    /// Reads a required array of a primitive type.
    /// </summary>
    T[] ReadArray();
}
