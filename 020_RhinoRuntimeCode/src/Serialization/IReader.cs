/*
 * Keyed reader over serialized data, the reading side of IWriter. The To members turn the reader
 * itself into typed readers for primitives, serializables or an Element. The keyed members reach
 * nested readers and elements, or read single values and arrays. Most value kinds have a Read form
 * that returns the value directly and a TryRead form that reports through a bool whether the key
 * was read.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

public interface
    IReader
    : IDisposable
{
    #region To

    /// <summary>
    /// ToPrimitive and ToPrimitiveArray read this reader's own content as T or T[], with no key
    /// involved.
    /// </summary>
    IPrimReader<T> ToPrimitive<T>();

    IPrimArrayReader<T> ToPrimitiveArray<T>();

    /// <summary>
    /// ToSingle and ToArray do the same for ISerializable types, each with optional and required
    /// read forms.
    /// </summary>
    ISingleReader<T> ToSingle<T>()
        where T : ISerializable;

    IArrayReader<T> ToArray<T>()
        where T : ISerializable;

    Element ToElement();

    #endregion

    #region Read

    /// <summary>
    /// GetKeys lists the keys this reader exposes, which the keyed members below take.
    /// </summary>
    IEnumerable<string> GetKeys();

    /// <summary>
    /// The out reader is annotated NotNullWhen(true), so after a true result it can be used without
    /// a null check.
    /// </summary>
    bool TryGetReader(string key, [NotNullWhen(true)] out IReader? reader);

    IReader GetReader(string key);

    bool TryGetElement(string key, [NotNullWhen(true)] out Element? element);

    Element GetElement(string key);

    /// <summary>
    /// Array reads return concrete arrays, whereas the matching IWriter methods accept any
    /// IEnumerable.
    /// </summary>
    byte ReadByte(string key);

    byte[] ReadByteArray(string key);

    int ReadInt32(string key);

    int[] ReadInt32Array(string key);

    uint ReadUInt32(string key);

    uint[] ReadUInt32Array(string key);

    long ReadInt64(string key);

    long[] ReadInt64Array(string key);

    ulong ReadUInt64(string key);

    ulong[] ReadUInt64Array(string key);



    float ReadFloat(string key);

    float[] ReadFloatArray(string key);

    double ReadDouble(string key);

    double[] ReadDoubleArray(string key);

    string ReadString(string key);

    string[] ReadStringArray(string key);

    bool ReadBoolean(string key);

    bool[] ReadBooleanArray(string key);

    Uri ReadUri(string key);

    Uri[] ReadUriArray(string key);

    Guid ReadGuid(string key);

    Guid[] ReadGuidArray(string key);

    DateTime ReadDateTime(string key);

    DateTime[] ReadDateTimeArray(string key);

    Version ReadVersion(string key);

    Version[] ReadVersionArray(string key);

    /// <summary>
    /// The struct, Enum constraint limits these reads to enum types.
    /// </summary>
    T ReadEnum<T>(string key) where T : struct, Enum;

    T[] ReadEnumArray<T>(string key) where T : struct, Enum;

    T Read<T>(string key) where T : ISerializable;

    T[] ReadArray<T>(string key) where T : ISerializable;

    /// <summary>
    /// Takes an existing instance and reads the keyed data into it instead of returning a new one.
    /// </summary>
    void Read<T>(string key, T value) where T : ISerializable;

    #endregion

    #region TryRead

    /// <summary>
    /// Try forms hand back the value through an out parameter and return whether the key was read.
    /// </summary>
    bool TryReadByte(string key, out byte value);

    bool TryReadByteArray(string key, [NotNullWhen(true)] out byte[]? array);

    bool TryReadInt32(string key, out int value);

    bool TryReadInt32Array(string key, [NotNullWhen(true)] out int[]? array);

    bool TryReadUInt32(string key, out uint value);

    bool TryReadUInt32Array(string key, [NotNullWhen(true)] out uint[]? array);

    bool TryReadInt64(string key, out long value);

    bool TryReadInt64Array(string key, [NotNullWhen(true)] out long[]? array);

    bool TryReadUInt64(string key, out ulong value);

    bool TryReadUInt64Array(string key, [NotNullWhen(true)] out ulong[]? array);



    bool TryReadFloat(string key, out float value);

    bool TryReadFloatArray(string key, [NotNullWhen(true)] out float[]? array);

    bool TryReadDouble(string key, out double value);

    bool TryReadDoubleArray(string key, [NotNullWhen(true)] out double[]? array);

    bool TryReadString(string key, [NotNullWhen(true)] out string? value);

    bool TryReadStringArray(string key, [NotNullWhen(true)] out string[]? array);

    bool TryReadBoolean(string key, out bool value);

    bool TryReadBooleanArray(string key, [NotNullWhen(true)] out bool[]? array);

    bool TryReadUri(string key, [NotNullWhen(true)] out Uri? value);

    bool TryReadUriArray(string key, [NotNullWhen(true)] out Uri[]? array);

    bool TryReadGuid(string key, out Guid value);

    bool TryReadGuidArray(string key, [NotNullWhen(true)] out Guid[]? array);

    bool TryReadDateTime(string key, out DateTime value);

    bool TryReadDateTimeArray(string key, [NotNullWhen(true)] out DateTime[]? array);

    bool TryReadVersion(string key, [NotNullWhen(true)] out Version? value);

    bool TryReadVersionArray(string key, [NotNullWhen(true)] out Version[]? array);

    bool TryReadEnum<T>(string key, out T value) where T : struct, Enum;

    bool TryReadEnumArray<T>(string key, [NotNullWhen(true)] out T[]? array) where T : struct, Enum;

    bool TryRead<T>(string key, [NotNullWhen(true)] out T? value) where T : ISerializable;

    bool TryReadArray<T>(string key, [NotNullWhen(true)] out T[]? array) where T : ISerializable;

    /// <summary>
    /// In-place counterpart of TryRead, filling the given instance and returning success.
    /// </summary>
    bool TryRead<T>(string key, T value) where T : ISerializable;

    #endregion
}
