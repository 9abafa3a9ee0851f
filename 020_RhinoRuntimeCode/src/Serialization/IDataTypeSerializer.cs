using System;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// A serializer of types.
/// </summary>
public interface IDataTypeSerializer
{
    /// <summary>
    /// Writes and reads a type itself rather than an instance of that type.
    /// </summary>
    bool TryWriteType(IWriter writer, Type dataType);

    bool TryReadType(IReader reader, [NotNullWhen(true)] out Type? dataType);
}
