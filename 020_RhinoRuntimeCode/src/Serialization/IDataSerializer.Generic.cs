namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Represents a bound serializer of data.
/// </summary>
public interface IDataSerializer<TData> :
    IDataSerializer
    where TData : ISerializable
{
    /// <summary>
    /// Typed overloads of the untyped serializer for a single data type.
    /// </summary>
    bool TryWrite(IWriter writer, TData data);

    bool TryRead(IReader reader, out TData data);
}
