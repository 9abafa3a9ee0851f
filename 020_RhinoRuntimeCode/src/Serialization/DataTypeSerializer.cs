using System;

namespace Rhino.Runtime.Code.Serialization
{
  /// <summary>
  /// Serializes types (without needing to serialize instance data)
  /// </summary>
  public abstract class DataTypeSerializer : IDataTypeSerializer
  {
    /// <summary>
    /// Returning false lets callers fall back to the other serializer interfaces.
    /// </summary>
    public abstract bool TryReadType(IReader reader, out Type dataType);
    public abstract bool TryWriteType(IWriter writer, Type dataType);
  }
}
