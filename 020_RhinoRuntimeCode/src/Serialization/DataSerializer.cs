/*
 * Adapts a typed serializer to the untyped IDataSerializer interface, so callers holding only
 * ISerializable reach the typed TryWrite and TryRead.
 */
namespace Rhino.Runtime.Code.Serialization
{
  public abstract class DataSerializer<TData> : IDataSerializer<TData>
  where TData : ISerializable
  {
    public abstract bool TryWrite(IWriter writer, TData data);
    public abstract bool TryRead(IReader reader, out TData data);

    bool IDataSerializer.TryWrite(IWriter writer, ISerializable data)
    {
      // Data of any other type gives false, not an exception.
      if (data is TData asData)
      {
        return TryWrite(writer, asData);
      }

      return false;
    }

    bool IDataSerializer.TryRead(IReader reader, out ISerializable data)
    {
      data = null;
      if (TryRead(reader, out var asData))
      {
        data = asData;
        return true;
      }

      return false;
    }
  }
}
