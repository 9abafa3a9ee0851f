/*
 * Proxy readers returned by ToPrimitive, ToPrimitiveArray, ToSingle and ToArray. Each one reads
 * the wrapped JsonStreamReader's whole element rather than a named property. The primitive proxies
 * send DateTime to the reader's text parser and every other type to the serializer. The single and
 * array proxies, limited to ISerializable types, go straight to the serializer. Every TryRead
 * catches any exception and returns false.
 */
using System;
using System.Text.Json;
using System.Reflection;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public partial class JsonStreamReader : Reader
  {
    protected class PrimReader<T> : ProxyReader<JsonStreamReader>, IPrimReader<T>
    {
      public PrimReader(JsonStreamReader reader) : base(reader) { }

      public bool TryRead(out T value)
      {
        try
        {
          value = Read();
          return true;
        }
        catch { }
        value = default;
        return false;
      }

      public virtual T Read()
      {
        var type = typeof(T);
        // DateTime is a struct, so this test passes only when T is exactly DateTime. A nullable
        // DateTime goes through the serializer instead.
        if (typeof(DateTime).IsAssignableFrom(type))
        {
          // The cast goes through object because the compiler cannot convert DateTime directly to
          // the open type T.
          return (T)(object)m_reader.ReadDateTimeValue();
        }
        return m_reader.ReadValue<T>();
      }
    }
    protected class PrimArrayReader<T> : ProxyReader<JsonStreamReader>, IPrimArrayReader<T>
    {
      public PrimArrayReader(JsonStreamReader reader) : base(reader) { }

      public bool TryReadArray(out T[] value)
      {
        try
        {
          value = ReadArray();
          return true;
        }
        catch { }
        value = null;
        return false;
      }

      public T[] ReadArray()
      {
        var type = typeof(T);
        if (typeof(DateTime).IsAssignableFrom(type))
        {
          // When T is DateTime, a DateTime array is already a T array, and the cast through object
          // satisfies the compiler.
          return (T[])(object)m_reader.ReadDateTimeArrayValue();
        }
        return m_reader.ReadArrayValue<T>();
      }
    }
    protected class SingleReader<T> : ProxyReader<JsonStreamReader>, ISingleReader<T>
      where T : ISerializable
    {
      public SingleReader(JsonStreamReader reader) : base(reader) { }

      public bool TryRead(out T value)
      {
        try
        {
          value = Read();
          return true;
        }
        catch { }
        value = default;
        return false;
      }

      public virtual T Read()
      {
        return m_reader.ReadValue<T>();
      }
    }
    protected class ArrayReader<T> : ProxyReader<JsonStreamReader>, IArrayReader<T>
      where T : ISerializable
    {
      public ArrayReader(JsonStreamReader reader) : base(reader) { }

      public bool TryReadArray(out T[] value)
      {
        try
        {
          value = ReadArray();
          return true;
        }
        catch { }
        // For an array type, default is null, which matches the failure result of PrimArrayReader.
        value = default;
        return false;
      }

      public virtual T[] ReadArray()
      {
        return m_reader.ReadArrayValue<T>();
      }
    }
  }
}
