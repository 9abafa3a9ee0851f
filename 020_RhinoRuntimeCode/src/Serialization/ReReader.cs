/*
 * Passes each reader operation it overrides through to an inner reader, with the same key and
 * arguments, and returns the inner result unchanged. A subclass can therefore derive from it and
 * override only the calls whose behaviour it needs to change. The inner reader is kept in a
 * protected, non-readonly field, so a subclass may redirect later calls to another reader.
 * Disposal is inherited from Reader, whose hook does nothing, so disposing this wrapper does not
 * dispose the inner reader.
 */
using System;

namespace Rhino.Runtime.Code.Serialization
{
  public abstract class ReReader : Reader
  {
    /// <summary>
    /// Unlike the readonly fields in ProxyReader and DeferredBase, this field can be reassigned by
    /// a subclass, and every forward reads it at call time.
    /// </summary>
    protected IReader m_reader;
    /// <summary>
    /// There is no null check: a null reader is stored as is, and each forwarded call then throws a
    /// NullReferenceException.
    /// </summary>
    protected ReReader(IReader reader)
    {
      m_reader = reader;
    }
    /// <summary>
    /// The typed sub-reader factories pass straight through, so the returned reader belongs to the
    /// inner reader. Calls made on it bypass any override a subclass adds to this wrapper.
    /// </summary>
    public override IPrimReader<T> ToPrimitive<T>() { return m_reader.ToPrimitive<T>(); }
    public override IPrimArrayReader<T> ToPrimitiveArray<T>() { return m_reader.ToPrimitiveArray<T>(); }
    public override ISingleReader<T> ToSingle<T>() { return m_reader.ToSingle<T>(); }
    public override IArrayReader<T> ToArray<T>() { return m_reader.ToArray<T>(); }
    /// <summary>
    /// The element comes from the inner reader. When it is reopened later, as DeferredReader does,
    /// it yields the inner reader's data path, not this wrapper or its overrides.
    /// </summary>
    public override Element ToElement() { return m_reader.ToElement(); }
    /// <summary>
    /// Key enumeration is whatever the inner reader reports, so a subclass that hides or renames
    /// keys must override this together with the matching reads.
    /// </summary>
    public override System.Collections.Generic.IEnumerable<string> GetKeys() { return m_reader.GetKeys(); }
    /// <summary>
    /// Child readers looked up by key are the inner reader's own, not wrapped again, so a
    /// subclass's overrides apply only at this level and not to nested data.
    /// </summary>
    public override bool TryGetReader(string key, out IReader reader) { return m_reader.TryGetReader(key, out reader); }
    public override IReader GetReader(string key) { return m_reader.GetReader(key); }
    /// <summary>
    /// The element lookups follow the same rule: the Try form returns the inner flag and out value
    /// untouched, and the Get form returns whatever the inner reader returns.
    /// </summary>
    public override bool TryGetElement(string key, out Element element) { return m_reader.TryGetElement(key, out element); }
    public override Element GetElement(string key) { return m_reader.GetElement(key); }
    /// <summary>
    /// Fills a caller-supplied instance in place through the inner reader. The ISerializable
    /// constraint on T is inherited from the abstract declaration in Reader.
    /// </summary>
    public override void Read<T>(string key, T value) { m_reader.Read<T>(key, value); }
    /// <summary>
    /// Returns the object the inner reader creates for the key. The array form below does the same
    /// for a whole sequence.
    /// </summary>
    public override T Read<T>(string key) { return m_reader.Read<T>(key); }
    public override T[] ReadArray<T>(string key) { return m_reader.ReadArray<T>(key); }
    /// <summary>
    /// The scalar and array reads for each primitive type forward the key unchanged. A missing key
    /// or a mismatched type behaves exactly as it does in the inner reader.
    /// </summary>
    public override bool ReadBoolean(string key) { return m_reader.ReadBoolean(key); }
    public override bool[] ReadBooleanArray(string key) { return m_reader.ReadBooleanArray(key); }
    public override byte ReadByte(string key) { return m_reader.ReadByte(key); }
    public override byte[] ReadByteArray(string key) { return m_reader.ReadByteArray(key); }
    public override DateTime ReadDateTime(string key) { return m_reader.ReadDateTime(key); }
    public override DateTime[] ReadDateTimeArray(string key) { return m_reader.ReadDateTimeArray(key); }
    public override double ReadDouble(string key) { return m_reader.ReadDouble(key); }
    public override double[] ReadDoubleArray(string key) { return m_reader.ReadDoubleArray(key); }
    /// <summary>
    /// The struct and Enum constraints come from Reader and cannot be restated on the override, so
    /// the generic enum reads compile with the bare type parameter.
    /// </summary>
    public override T ReadEnum<T>(string key) { return m_reader.ReadEnum<T>(key); }
    public override T[] ReadEnumArray<T>(string key) { return m_reader.ReadEnumArray<T>(key); }
    public override float ReadFloat(string key) { return m_reader.ReadFloat(key); }
    public override float[] ReadFloatArray(string key) { return m_reader.ReadFloatArray(key); }
    public override Guid ReadGuid(string key) { return m_reader.ReadGuid(key); }
    public override Guid[] ReadGuidArray(string key) { return m_reader.ReadGuidArray(key); }
    public override int ReadInt32(string key) { return m_reader.ReadInt32(key); }
    public override int[] ReadInt32Array(string key) { return m_reader.ReadInt32Array(key); }
    public override long ReadInt64(string key) { return m_reader.ReadInt64(key); }
    public override long[] ReadInt64Array(string key) { return m_reader.ReadInt64Array(key); }
    public override string ReadString(string key) { return m_reader.ReadString(key); }
    public override string[] ReadStringArray(string key) { return m_reader.ReadStringArray(key); }
    public override uint ReadUInt32(string key) { return m_reader.ReadUInt32(key); }
    public override uint[] ReadUInt32Array(string key) { return m_reader.ReadUInt32Array(key); }
    public override ulong ReadUInt64(string key) { return m_reader.ReadUInt64(key); }
    public override ulong[] ReadUInt64Array(string key) { return m_reader.ReadUInt64Array(key); }
    public override Uri ReadUri(string key) { return m_reader.ReadUri(key); }
    public override Uri[] ReadUriArray(string key) { return m_reader.ReadUriArray(key); }
    /// <summary>
    /// Each pair of methods is forwarded separately. Overriding ReadVersion alone still sends
    /// ReadVersionArray and TryReadVersion to the inner reader, so related overrides have to be
    /// kept together.
    /// </summary>
    public override Version ReadVersion(string key) { return m_reader.ReadVersion(key); }
    public override Version[] ReadVersionArray(string key) { return m_reader.ReadVersionArray(key); }
    /// <summary>
    /// The Try variants return the inner reader's success flag and out value as they are. This
    /// wrapper adds no default, fallback or exception handling.
    /// </summary>
    public override bool TryRead<T>(string key, T value) { return m_reader.TryRead<T>(key, value); }
    /// <summary>
    /// The out overload hands back a new object, while the overload above fills an existing one.
    /// Both report success only through the inner reader's flag.
    /// </summary>
    public override bool TryRead<T>(string key, out T value) { return m_reader.TryRead<T>(key, out value); }
    public override bool TryReadArray<T>(string key, out T[] array) { return m_reader.TryReadArray<T>(key, out array); }
    public override bool TryReadBoolean(string key, out bool value) { return m_reader.TryReadBoolean(key, out value); }
    public override bool TryReadBooleanArray(string key, out bool[] array) { return m_reader.TryReadBooleanArray(key, out array); }
    public override bool TryReadByte(string key, out byte value) { return m_reader.TryReadByte(key, out value); }
    public override bool TryReadByteArray(string key, out byte[] array) { return m_reader.TryReadByteArray(key, out array); }
    public override bool TryReadDateTime(string key, out DateTime value) { return m_reader.TryReadDateTime(key, out value); }
    public override bool TryReadDateTimeArray(string key, out DateTime[] array) { return m_reader.TryReadDateTimeArray(key, out array); }
    public override bool TryReadDouble(string key, out double value) { return m_reader.TryReadDouble(key, out value); }
    public override bool TryReadDoubleArray(string key, out double[] array) { return m_reader.TryReadDoubleArray(key, out array); }
    public override bool TryReadEnum<T>(string key, out T value) { return m_reader.TryReadEnum<T>(key, out value); }
    public override bool TryReadEnumArray<T>(string key, out T[] array) { return m_reader.TryReadEnumArray<T>(key, out array); }
    public override bool TryReadFloat(string key, out float value) { return m_reader.TryReadFloat(key, out value); }
    public override bool TryReadFloatArray(string key, out float[] array) { return m_reader.TryReadFloatArray(key, out array); }
    public override bool TryReadGuid(string key, out Guid value) { return m_reader.TryReadGuid(key, out value); }
    public override bool TryReadGuidArray(string key, out Guid[] array) { return m_reader.TryReadGuidArray(key, out array); }
    public override bool TryReadInt32(string key, out int value) { return m_reader.TryReadInt32(key, out value); }
    public override bool TryReadInt32Array(string key, out int[] array) { return m_reader.TryReadInt32Array(key, out array); }
    public override bool TryReadInt64(string key, out long value) { return m_reader.TryReadInt64(key, out value); }
    public override bool TryReadInt64Array(string key, out long[] array) { return m_reader.TryReadInt64Array(key, out array); }
    public override bool TryReadString(string key, out string value) { return m_reader.TryReadString(key, out value); }
    public override bool TryReadStringArray(string key, out string[] array) { return m_reader.TryReadStringArray(key, out array); }
    public override bool TryReadUInt32(string key, out uint value) { return m_reader.TryReadUInt32(key, out value); }
    public override bool TryReadUInt32Array(string key, out uint[] array) { return m_reader.TryReadUInt32Array(key, out array); }
    public override bool TryReadUInt64(string key, out ulong value) { return m_reader.TryReadUInt64(key, out value); }
    public override bool TryReadUInt64Array(string key, out ulong[] array) { return m_reader.TryReadUInt64Array(key, out array); }
    public override bool TryReadUri(string key, out Uri value) { return m_reader.TryReadUri(key, out value); }
    public override bool TryReadUriArray(string key, out Uri[] array) { return m_reader.TryReadUriArray(key, out array); }
    /// <summary>
    /// As with the plain reads, a subclass that changes how versions are read should override this
    /// Try form too, or callers using TryReadVersion will see the inner behaviour.
    /// </summary>
    public override bool TryReadVersion(string key, out Version value) { return m_reader.TryReadVersion(key, out value); }
    public override bool TryReadVersionArray(string key, out Version[] array) { return m_reader.TryReadVersionArray(key, out array); }
  }
}
