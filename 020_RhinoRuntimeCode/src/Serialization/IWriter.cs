/*
 * Keyed writer for serialized data, the writing side of IReader. The To members turn the writer
 * itself into typed writers for primitives, serializables or an Element. GetWriter opens a nested
 * writer, and the Write members store single values and sequences under keys. Array writes accept
 * any IEnumerable, so the caller need not build an array first.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

public interface
    IWriter :
        IDisposable
{
    #region To

    /// <summary>
    /// ToPrimitive and ToPrimitiveArray write this writer's own content as T or a sequence of T,
    /// with no key.
    /// </summary>
    IPrimWriter<T> ToPrimitive<T>();

    IPrimArrayWriter<T> ToPrimitiveArray<T>();

    /// <summary>
    /// ToSingle and ToArray do the same for ISerializable types.
    /// </summary>
    ISingleWriter<T> ToSingle<T>() where T : ISerializable;

    IArrayWriter<T> ToArray<T>() where T : ISerializable;

    /// <summary>
    /// ToElement writes this writer's content as an Element.
    /// </summary>
    IElementWriter ToElement();

    #endregion

    #region Write

    /// <summary>
    /// Gets a <see cref="IWriter"/> by <paramref name="key"/>.
    /// </summary>
    /// <param name="key">The / seperated key.</param>
    IWriter GetWriter(string key);

    /// <summary>
    /// Each keyed write stores the value under its key; the paired Array forms take a sequence of
    /// the same type.
    /// </summary>
    void WriteByte(string key, byte value);

    void WriteByteArray(string key, IEnumerable<byte> array);

    void WriteInt32(string key, int value);

    void WriteInt32Array(string key, IEnumerable<int> array);

    void WriteUInt32(string key, uint value);

    void WriteUInt32Array(string key, IEnumerable<uint> array);

    void WriteInt64(string key, long value);

    void WriteInt64Array(string key, IEnumerable<long> array);

    void WriteUInt64(string key, ulong value);

    void WriteUInt64Array(string key, IEnumerable<ulong> array);



    void WriteFloat(string key, float value);

    void WriteFloatArray(string key, IEnumerable<float> array);

    void WriteDouble(string key, double value);

    void WriteDoubleArray(string key, IEnumerable<double> array);

    void WriteDecimal(string key, decimal value);

    void WriteDecimalArray(string key, IEnumerable<decimal> array);

    void WriteString(string key, string value);

    void WriteStringArray(string key, IEnumerable<string> array);

    void WriteBoolean(string key, bool value);

    void WriteBooleanArray(string key, IEnumerable<bool> array);

    void WriteUri(string key, Uri value);

    void WriteUriArray(string key, IEnumerable<Uri> array);

    void WriteGuid(string key, Guid value);

    void WriteGuidArray(string key, IEnumerable<Guid> array);

    void WriteDateTime(string key, DateTime value);

    void WriteDateTimeArray(string key, IEnumerable<DateTime> array);

    void WriteVersion(string key, Version value);

    void WriteVersionArray(string key, IEnumerable<Version> array);

    /// <summary>
    /// The struct, Enum constraint limits these writes to enum types.
    /// </summary>
    void WriteEnum<T>(string key, T value) where T : struct, Enum;

    void WriteEnumArray<T>(string key, IEnumerable<T> array) where T : struct, Enum;

    void Write<T>(string key, T value) where T : ISerializable;

    void WriteArray<T>(string key, IEnumerable<T> array) where T : ISerializable;

    /// <summary>
    /// Stores a prebuilt Element under the key.
    /// </summary>
    void WriteElement(string key, Element element);
    #endregion
}
