namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Represents an unbound serializer of data.
/// </summary>
public interface IDataSerializer
{
    /// <summary>
    /// Untyped serializer; a false result means the data was not written or read.
    /// </summary>
    bool TryWrite(IWriter writer, ISerializable data);
    bool TryRead(IReader reader, out ISerializable data);
}
