/*
 * Declares the complete keyed read surface as abstract members. For each supported type there is a
 * scalar read, an array read, and Try variants that return a success flag with the value as an out
 * parameter. Generic overloads cover ISerializable objects and enums, and To methods produce typed
 * sub-readers or a reopenable Element. Dispose follows the standard pattern with an empty virtual
 * hook, so a subclass releases its resources by overriding Dispose(bool).
 */
using System;

namespace Rhino.Runtime.Code.Serialization
{
  /// <summary>
  /// A concrete reader derives from this and supplies every abstract member; ReReader, for example,
  /// forwards each one to an inner reader.
  /// </summary>
  public abstract class Reader : IReader
  {
    /// <summary>
    /// ToPrimitive and ToPrimitiveArray accept any T, which leaves the supported primitive types to
    /// the implementation. ToSingle and ToArray below require ISerializable.
    /// </summary>
    public abstract IPrimReader<T> ToPrimitive<T>();
    public abstract IPrimArrayReader<T> ToPrimitiveArray<T>();
    public abstract ISingleReader<T> ToSingle<T>() where T : ISerializable;
    public abstract IArrayReader<T> ToArray<T>() where T : ISerializable;

    /// <summary>
    /// ToElement captures the current data as an Element. DeferredReader stores that element and
    /// later reopens it through ToReader.
    /// </summary>
    public abstract Element ToElement();
    public abstract System.Collections.Generic.IEnumerable<string> GetKeys();

    /// <summary>
    /// Try and Get pairs for child readers: the Try form reports a missing key by returning false.
    /// The Get form can signal one only through its return value or an exception.
    /// </summary>
    public abstract bool TryGetReader(string key, out IReader reader);
    public abstract IReader GetReader(string key);

    public abstract bool TryGetElement(string key, out Element element);
    public abstract Element GetElement(string key);

    /// <summary>
    /// There are two object reads: one fills a caller-supplied instance, and the other returns an
    /// instance the implementation produces.
    /// </summary>
    public abstract void Read<T>(string key, T value) where T : ISerializable;
    public abstract T Read<T>(string key) where T : ISerializable;
    public abstract T[] ReadArray<T>(string key) where T : ISerializable;

    /// <summary>
    /// Each primitive type has a matching scalar and array method keyed by the same string.
    /// Implementations decide how a missing key or a wrong type is reported.
    /// </summary>
    public abstract bool ReadBoolean(string key);
    public abstract bool[] ReadBooleanArray(string key);

    public abstract byte ReadByte(string key);
    public abstract byte[] ReadByteArray(string key);

    public abstract DateTime ReadDateTime(string key);
    public abstract DateTime[] ReadDateTimeArray(string key);

    public abstract double ReadDouble(string key);
    public abstract double[] ReadDoubleArray(string key);

    /// <summary>
    /// The struct and Enum constraints limit these reads to enum types, so a nullable enum or a
    /// non-enum argument does not compile.
    /// </summary>
    public abstract T ReadEnum<T>(string key) where T : struct, Enum;
    public abstract T[] ReadEnumArray<T>(string key) where T : struct, Enum;

    public abstract float ReadFloat(string key);
    public abstract float[] ReadFloatArray(string key);

    public abstract Guid ReadGuid(string key);
    public abstract Guid[] ReadGuidArray(string key);

    public abstract int ReadInt32(string key);
    public abstract int[] ReadInt32Array(string key);

    public abstract long ReadInt64(string key);
    public abstract long[] ReadInt64Array(string key);

    public abstract string ReadString(string key);
    public abstract string[] ReadStringArray(string key);

    public abstract uint ReadUInt32(string key);
    public abstract uint[] ReadUInt32Array(string key);

    public abstract ulong ReadUInt64(string key);
    public abstract ulong[] ReadUInt64Array(string key);

    public abstract Uri ReadUri(string key);
    public abstract Uri[] ReadUriArray(string key);

    public abstract Version ReadVersion(string key);
    public abstract Version[] ReadVersionArray(string key);

    /// <summary>
    /// The TryRead overload taking a plain T fills an existing object, mirroring Read(key, value).
    /// The out overload creates a new one.
    /// </summary>
    public abstract bool TryRead<T>(string key, T value) where T : ISerializable;
    public abstract bool TryRead<T>(string key, out T value) where T : ISerializable;
    public abstract bool TryReadArray<T>(string key, out T[] array) where T : ISerializable;

    /// <summary>
    /// Each Try method pairs with the Read method of the same type. It returns false instead of the
    /// Read method's failure behaviour, and the out value is then whatever the implementation
    /// assigns.
    /// </summary>
    public abstract bool TryReadBoolean(string key, out bool value);
    public abstract bool TryReadBooleanArray(string key, out bool[] array);

    public abstract bool TryReadByte(string key, out byte value);
    public abstract bool TryReadByteArray(string key, out byte[] array);

    public abstract bool TryReadDateTime(string key, out DateTime value);
    public abstract bool TryReadDateTimeArray(string key, out DateTime[] array);

    public abstract bool TryReadDouble(string key, out double value);
    public abstract bool TryReadDoubleArray(string key, out double[] array);

    public abstract bool TryReadEnum<T>(string key, out T value) where T : struct, Enum;
    public abstract bool TryReadEnumArray<T>(string key, out T[] array) where T : struct, Enum;

    public abstract bool TryReadFloat(string key, out float value);
    public abstract bool TryReadFloatArray(string key, out float[] array);

    public abstract bool TryReadGuid(string key, out Guid value);
    public abstract bool TryReadGuidArray(string key, out Guid[] array);

    public abstract bool TryReadInt32(string key, out int value);
    public abstract bool TryReadInt32Array(string key, out int[] array);

    public abstract bool TryReadInt64(string key, out long value);
    public abstract bool TryReadInt64Array(string key, out long[] array);

    public abstract bool TryReadString(string key, out string value);
    public abstract bool TryReadStringArray(string key, out string[] array);

    public abstract bool TryReadUInt32(string key, out uint value);
    public abstract bool TryReadUInt32Array(string key, out uint[] array);

    public abstract bool TryReadUInt64(string key, out ulong value);
    public abstract bool TryReadUInt64Array(string key, out ulong[] array);

    public abstract bool TryReadUri(string key, out Uri value);
    public abstract bool TryReadUriArray(string key, out Uri[] array);

    public abstract bool TryReadVersion(string key, out Version value);
    public abstract bool TryReadVersionArray(string key, out Version[] array);


    /// <summary>
    /// Runs the hook with disposing set to true and suppresses finalization. No finalizer is
    /// declared here, so the suppression matters only for a subclass that adds one.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    /// <summary>
    /// Empty here, so disposing a Reader releases nothing unless a subclass overrides this hook.
    /// </summary>
    protected virtual void Dispose(bool disposing) { }
  }
}
