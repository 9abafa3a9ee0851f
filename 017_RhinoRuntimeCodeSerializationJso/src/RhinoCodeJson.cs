/*
 * Connects System.Text.Json to the ISerializable reading and writing model. RhinoCodeJson always
 * serializes with options that include RhinoCodeSerializableFactory, so System.Text.Json sends
 * ISerializable types to RhinoCodeSerializableConverter. That converter wraps the incoming
 * JsonElement in RhinoCodeJsonReader, or wraps the outgoing Utf8JsonWriter in RhinoCodeJsonWriter.
 * Both wrappers pass the same options on for nested values, so a nested ISerializable returns
 * through the factory and gets a wrapper of its own. Primitives go through JsonSerializer. Guid,
 * DateTime, Uri, Version and enum values are written as strings in fixed forms that the reader
 * parses back.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Serialization;
namespace Rhino.Runtime.Code.Serialization.Json
{
    /// <summary>
    /// Public entry points; each call builds a new options instance, so the shared default options
    /// are never modified.
    /// </summary>
    public static class RhinoCodeJson
    {
        /// <summary>
        /// With default options the output is indented and null properties of ordinary objects are
        /// left out; ISerializable values anywhere in the graph are written by the converter.
        /// </summary>
        public static string Serialize<T>(T data, JsonSerializerOptions? options = null) => JsonSerializer.Serialize(data, BuildJsonSerializerOptions(options));
        /// <summary>
        /// Returns default when the JSON is the literal null. A failure inside an ISerializable
        /// surfaces as the converter's wrapped exception.
        /// </summary>
        public static TValue? Deserialize<TValue>(string json, JsonSerializerOptions? options = null) => JsonSerializer.Deserialize<TValue>(json, BuildJsonSerializerOptions(options));
        /// <summary>
        /// Shared template that this class only copies, so its Converters list keeps just the
        /// factory.
        /// </summary>
        public static JsonSerializerOptions DefaultJsonSerializerOptions { get; } = new JsonSerializerOptions
        {
            Converters = { new RhinoCodeSerializableFactory() },
            WriteIndented = true,
            DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        };
        /// <summary>
        /// With no caller options, the result is a copy of the defaults. Otherwise the caller's
        /// settings are copied (their indentation and ignore rules, not the defaults') and the
        /// default converters are appended after the caller's own. System.Text.Json uses the first
        /// converter in the list that can handle a type, so a caller's converter for an
        /// ISerializable type takes precedence over the factory.
        /// </summary>
        private static JsonSerializerOptions BuildJsonSerializerOptions(JsonSerializerOptions? options = null)
        {
            JsonSerializerOptions jsonSerializerOptions;
            if (options is null)
                jsonSerializerOptions = new JsonSerializerOptions(DefaultJsonSerializerOptions);
            else
            {
                // Copying first leaves the caller's instance untouched; adding converters to an
                // options object that has already been used for serialization would throw.
                jsonSerializerOptions = new JsonSerializerOptions(options);

                // The same factory instance is shared by every copy; it has no fields, so sharing
                // it carries no state. If the caller's options already contain a factory, the list
                // now holds two, and the first one found handles each type.
                foreach (var jsonConverter in DefaultJsonSerializerOptions.Converters)
                    jsonSerializerOptions.Converters.Add(jsonConverter);
            }

            return jsonSerializerOptions;
        }
    }
    internal partial class RhinoCodeJsonReader : IReader
    {
        /// <summary>
        /// The converter passes in the options it was called with, so nested ISerializable values
        /// read through _options go back through the factory and get a reader of their own.
        /// </summary>
        public RhinoCodeJsonReader(JsonElement value, JsonSerializerOptions options)
        {
            _value = value;
            _options = options;
        }
        /// <summary>
        /// Never advanced or consumed: every unnamed read interprets this whole value again, so two
        /// unnamed reads return the same data.
        /// </summary>
        private readonly JsonElement _value;
        private readonly JsonSerializerOptions _options;
        public byte ReadByte(string name) => _ReadValue<byte>(name);
        public byte[] ReadByteArray(string name) => _ReadArray<byte>(name);
        public int ReadInt32(string name) => _ReadValue<int>(name);
        public int[] ReadInt32Array(string name) => _ReadArray<int>(name);
        public uint ReadUInt32(string name) => _ReadValue<uint>(name);
        public uint[] ReadUInt32Array(string name) => _ReadArray<uint>(name);
        public long ReadInt64(string name) => _ReadValue<long>(name);
        public long[] ReadInt64Array(string name) => _ReadArray<long>(name);
        public ulong ReadUInt64(string name) => _ReadValue<ulong>(name);
        public ulong[] ReadUInt64Array(string name) => _ReadArray<ulong>(name);
        public float ReadFloat(string name) => _ReadValue<float>(name);
        public float[] ReadFloatArray(string name) => _ReadArray<float>(name);
        public double ReadDouble(string name) => _ReadValue<double>(name);
        public double[] ReadDoubleArray(string name) => _ReadArray<double>(name);
        public string ReadString(string name) => _ReadValue<string>(name);
        public string[] ReadStringArray(string name) => _ReadArray<string>(name);
        public bool ReadBoolean(string name) => _ReadValue<bool>(name);
        public bool[] ReadBooleanArray(string name) => _ReadArray<bool>(name);
        public Uri ReadUri(string name) => _ReadValue<Uri>(name);
        public Uri[] ReadUriArray(string name) => _ReadArray<Uri>(name);
        public Guid ReadGuid(string name) => _ReadValue<Guid>(name);
        public Guid[] ReadGuidArray(string name) => _ReadArray<Guid>(name);
        public DateTime ReadDateTime(string name) => _ReadDateTimeValue(name);
        public DateTime[] ReadDateTimeArray(string name) => _ReadDateTimeArray(name);
        public Version ReadVersion(string name) => _ReadValue<Version>(name);
        public Version[] ReadVersionArray(string name) => _ReadArray<Version>(name);
        public T ReadEnum<T>(string name) where T : struct, Enum => _ReadEnumValue<T>(name);
        public T[] ReadEnumArray<T>(string name) where T : struct, Enum => _ReadEnumArray<T>(name);
        public T Read<T>(string name) where T : ISerializable => _ReadValue<T>(name);
        public T[] ReadArray<T>(string name) where T : ISerializable => _ReadArray<T>(name);
        public bool TryReadByte(string name, out byte value) => _TryReadValue(name, out value);
        public bool TryReadByteArray(string name, out byte[]? array) => _TryReadArray(name, out array);
        public bool TryReadInt32(string name, out int value) => _TryReadValue(name, out value);
        public bool TryReadInt32Array(string name, out int[]? array) => _TryReadArray(name, out array);
        public bool TryReadUInt32(string name, out uint value) => _TryReadValue(name, out value);
        public bool TryReadUInt32Array(string name, out uint[]? array) => _TryReadArray(name, out array);
        public bool TryReadInt64(string name, out long value) => _TryReadValue(name, out value);
        public bool TryReadInt64Array(string name, out long[]? array) => _TryReadArray(name, out array);
        public bool TryReadUInt64(string name, out ulong value) => _TryReadValue(name, out value);
        public bool TryReadUInt64Array(string name, out ulong[]? array) => _TryReadArray(name, out array);
        public bool TryReadFloat(string name, out float value) => _TryReadValue(name, out value);
        public bool TryReadFloatArray(string name, out float[]? array) => _TryReadArray(name, out array);
        public bool TryReadDouble(string name, out double value) => _TryReadValue(name, out value);
        public bool TryReadDoubleArray(string name, out double[]? array) => _TryReadArray(name, out array);
        public bool TryReadString(string name, out string? value) => _TryReadValue(name, out value);
        public bool TryReadStringArray(string name, out string[]? array) => _TryReadArray(name, out array);
        public bool TryReadBoolean(string name, out bool value) => _TryReadValue(name, out value);
        public bool TryReadBooleanArray(string name, out bool[]? array) => _TryReadArray(name, out array);
        public bool TryReadUri(string name, out Uri? value) => _TryReadValue(name, out value);
        public bool TryReadUriArray(string name, out Uri[]? array) => _TryReadArray(name, out array);
        public bool TryReadGuid(string name, out Guid value) => _TryReadValue(name, out value);
        public bool TryReadGuidArray(string name, out Guid[]? array) => _TryReadArray(name, out array);
        public bool TryReadDateTime(string name, out DateTime value) => _TryReadDateTimeValue(name, out value);
        public bool TryReadDateTimeArray(string name, out DateTime[]? array) => _TryReadDateTimeArray(name, out array);
        public bool TryReadVersion(string name, out Version? value) => _TryReadValue(name, out value);
        public bool TryReadVersionArray(string name, out Version[]? array) => _TryReadArray(name, out array);
        public bool TryReadEnum<T>(string name, out T value) where T : struct, Enum => _TryReadEnumValue(name, out value);
        public bool TryReadEnumArray<T>(string name, out T[]? array) where T : struct, Enum => _TryReadEnumArray(name, out array);
        public bool TryRead<T>(string name, out T? value) where T : ISerializable => _TryReadValue(name, out value);
        public bool TryReadArray<T>(string name, out T[]? array) where T : ISerializable => _TryReadArray(name, out array);
        /// <summary>
        /// Unnamed reads treat the entire wrapped value as the requested type and throw on a
        /// mismatch; the TryRead counterparts below catch the exception and return false.
        /// </summary>
        public byte ReadByte() => _ReadValue<byte>();
        public byte[] ReadByteArray() => _ReadArray<byte>();
        public int ReadInt32() => _ReadValue<int>();
        public int[] ReadInt32Array() => _ReadArray<int>();
        public uint ReadUInt32() => _ReadValue<uint>();
        public uint[] ReadUInt32Array() => _ReadArray<uint>();
        public long ReadInt64() => _ReadValue<long>();
        public long[] ReadInt64Array() => _ReadArray<long>();
        public ulong ReadUInt64() => _ReadValue<ulong>();
        public ulong[] ReadUInt64Array() => _ReadArray<ulong>();
        public float ReadFloat() => _ReadValue<float>();
        public float[] ReadFloatArray() => _ReadArray<float>();
        public double ReadDouble() => _ReadValue<double>();
        public double[] ReadDoubleArray() => _ReadArray<double>();
        public bool ReadBoolean() => _ReadValue<bool>();
        public bool[] ReadBooleanArray() => _ReadArray<bool>();
        public string ReadString() => _ReadValue<string>();
        public string[] ReadStringArray() => _ReadArray<string>();
        public Uri ReadUri() => _ReadValue<Uri>();
        public Uri[] ReadUriArray() => _ReadArray<Uri>();
        public Guid ReadGuid() => _ReadValue<Guid>();
        public Guid[] ReadGuidArray() => _ReadArray<Guid>();
        public DateTime ReadDateTime() => _ReadDateTimeValue();
        public DateTime[] ReadDateTimeArray() => _ReadDateTimeArray();
        public Version ReadVersion() => _ReadValue<Version>();
        public Version[] ReadVersionArray() => _ReadArray<Version>();
        public T ReadEnum<T>() where T : struct, Enum => _ReadEnumValue<T>();
        public T[] ReadEnumArray<T>() where T : struct, Enum => _ReadEnumArray<T>();
        /// <summary>
        /// These pass _value to the element-taking try helpers directly instead of going through
        /// the parameterless helpers.
        /// </summary>
        public bool TryReadByte(out byte value) => _TryReadValue(_value, out value);
        public bool TryReadByteArray(out byte[]? array) => _TryReadArray(_value, out array);
        public bool TryReadInt32(out int value) => _TryReadValue(_value, out value);
        public bool TryReadInt32Array(out int[]? array) => _TryReadArray(_value, out array);
        public bool TryReadUInt32(out uint value) => _TryReadValue(_value, out value);
        public bool TryReadUInt32Array(out uint[]? array) => _TryReadArray(_value, out array);
        public bool TryReadInt64(out long value) => _TryReadValue(_value, out value);
        public bool TryReadInt64Array(out long[]? array) => _TryReadArray(_value, out array);
        public bool TryReadUInt64(out ulong value) => _TryReadValue(_value, out value);
        public bool TryReadUInt64Array(out ulong[]? array) => _TryReadArray(_value, out array);
        public bool TryReadFloat(out float value) => _TryReadValue(_value, out value);
        public bool TryReadFloatArray(out float[]? array) => _TryReadArray(_value, out array);
        public bool TryReadDouble(out double value) => _TryReadValue(_value, out value);
        public bool TryReadDoubleArray(out double[]? array) => _TryReadArray(_value, out array);
        public bool TryReadString(out string? value) => _TryReadValue(_value, out value);
        public bool TryReadStringArray(out string[]? array) => _TryReadArray(_value, out array);
        public bool TryReadBoolean(out bool value) => _TryReadValue(_value, out value);
        public bool TryReadBooleanArray(out bool[]? array) => _TryReadArray(_value, out array);
        public bool TryReadUri(out Uri? value) => _TryReadValue(_value, out value);
        public bool TryReadUriArray(out Uri[]? array) => _TryReadArray(_value, out array);
        public bool TryReadGuid(out Guid value) => _TryReadValue(_value, out value);
        public bool TryReadGuidArray(out Guid[]? array) => _TryReadArray(_value, out array);
        public bool TryReadDateTime(out DateTime value) => _TryReadDateTimeValue(_value, out value);
        public bool TryReadDateTimeArray(out DateTime[]? array) => _TryReadDateTimeArray(_value, out array);
        public bool TryReadVersion(out Version? value) => _TryReadValue(_value, out value);
        public bool TryReadVersionArray(out Version[]? array) => _TryReadArray(_value, out array);
        public bool TryReadEnum<T>(out T value) where T : struct, Enum => _TryReadEnumValue(_value, out value);
        public bool TryReadEnumArray<T>(out T[]? array) where T : struct, Enum => _TryReadEnumArray(_value, out array);
        public bool TryRead<T>(out T? value) where T : ISerializable => _TryReadValue(_value, out value);
        public bool TryReadArray<T>(out T[]? array) where T : ISerializable => _TryReadArray(_value, out array);
        /// <summary>
        /// Parameterless helpers bind the wrapped element so the public members need not repeat it.
        /// </summary>
        private T _ReadValue<T>() => _ReadValue<T>(_value);
        private T[] _ReadArray<T>() => _ReadArray<T>(_value);
        private T _ReadEnumValue<T>() where T : struct, Enum => _ReadEnumValue<T>(_value);
        private T[] _ReadEnumArray<T>() where T : struct, Enum => _ReadEnumArray<T>(_value);
        private DateTime _ReadDateTimeValue() => _ReadDateTimeValue(_value);
        private DateTime[] _ReadDateTimeArray() => _ReadDateTimeArray(_value);
        /// <summary>
        /// Deserializes from the raw JSON text so that _options, and with it the factory and any
        /// caller converters, apply. For example, the raw text 300 read as byte throws because it
        /// is out of range.
        /// </summary>
        private T? _ReadValue<T>(JsonElement element) => JsonSerializer.Deserialize<T>(element.GetRawText(), _options);
        /// <summary>
        /// Builds the result one element at a time and drops any element that fails, so the result
        /// can be shorter than the JSON array: [1, "x", 3] read as int yields {1, 3}. If the
        /// element is not an array, GetArrayLength throws, and nothing here catches it.
        /// </summary>
        private T[] _ReadArray<T>(JsonElement element)
        {
            var list = new List<T>();
            for (var i = 0; i < element.GetArrayLength(); i++)
            {
                // Catching per element keeps one bad entry from discarding the others.
                try { list.Add(_ReadValue<T>(element[i])); }
                catch { }
            }
            return list.ToArray();
        }
        /// <summary>
        /// Counterpart of WriteEnum: the JSON must be a string, which is matched first as a member
        /// name and then against the EnumValueNameAttribute names on the enum's fields. A JSON
        /// number throws while being deserialized as a string, before either match is tried.
        /// </summary>
        private T _ReadEnumValue<T>(JsonElement element) where T : struct, Enum
        {
            var name = JsonSerializer.Deserialize<string>(element.GetRawText(), _options);
            // Enum.TryParse also accepts numeric text and comma-separated member lists, so "7" or
            // "A, B", which WriteEnum writes for undefined or combined flag values, read back as
            // those values. Matching is case-sensitive.
            if (Enum.TryParse<T>(name, out var value))
                return value;
            else
            {
                // Reached only when the text is not a member name, so a member name wins over an
                // attribute name that happens to equal it. The fields are inspected by reflection
                // on every call.
                var fields = typeof(T).GetFields();
                foreach (var field in fields)
                    if (field.GetCustomAttribute<EnumValueNameAttribute>() is EnumValueNameAttribute enumValueNameAttribute && enumValueNameAttribute.Name == name)
                        return (T)field.GetValue(null);
            }

            // Thrown when neither match succeeds; the try helpers turn this into false, and the
            // array reader drops the element.
            throw new Exception($"Can not read enum value {name} in enum type {typeof(T)}");
        }
        /// <summary>
        /// Same element-dropping behavior as _ReadArray, applied to enum elements.
        /// </summary>
        private T[] _ReadEnumArray<T>(JsonElement element) where T : struct, Enum
        {
            var list = new List<T>();
            for (var i = 0; i < element.GetArrayLength(); i++)
            {
                try { list.Add(_ReadEnumValue<T>(element[i])); }
                catch { }
            }
            return list.ToArray();
        }
        /// <summary>
        /// Parsed with the current culture so older culture-dependent text still reads. The
        /// round-trip text written by the writer parses the same under any culture and keeps its
        /// Kind.
        /// </summary>
        private DateTime _ReadDateTimeValue(JsonElement element) => DateTime.Parse(element.GetString(), CultureInfo.CurrentCulture, DateTimeStyles.RoundtripKind);
        /// <summary>
        /// A non-string element makes GetString throw, and a JSON null passes null to
        /// DateTime.Parse; either way that element is dropped, as is any text DateTime.Parse
        /// rejects.
        /// </summary>
        private DateTime[] _ReadDateTimeArray(JsonElement element)
        {
            var list = new List<DateTime>();
            for (var i = 0; i < element.GetArrayLength(); i++)
            {
                try { list.Add(_ReadDateTimeValue(element[i])); }
                catch { }
            }
            return list.ToArray();
        }
        /// <summary>
        /// Every try helper has this shape: any exception becomes false, and the out value is set
        /// to default (0, false, null, Guid.Empty, DateTime.MinValue).
        /// </summary>
        private bool _TryReadValue<T>(JsonElement element, out T? value)
        {
            try { value = _ReadValue<T>(element); return true; }
            catch { }
            value = default;
            return false;
        }
        /// <summary>
        /// Returns true even when elements were dropped, because per-element failures are absorbed
        /// inside _ReadArray. It returns false only when the element cannot be read as an array at
        /// all.
        /// </summary>
        private bool _TryReadArray<T>(JsonElement element, out T[]? array)
        {
            try { array = _ReadArray<T>(element); return true; }
            catch { }
            array = default;
            return false;
        }
        /// <summary>
        /// Returns false for a non-string value or for text that matches neither a member name nor
        /// an attribute name.
        /// </summary>
        private bool _TryReadEnumValue<T>(JsonElement element, out T value) where T : struct, Enum
        {
            try { value = _ReadEnumValue<T>(element); return true; }
            catch { }
            value = default;
            return false;
        }
        private bool _TryReadEnumArray<T>(JsonElement element, out T[]? array) where T : struct, Enum
        {
            try { array = _ReadEnumArray<T>(element); return true; }
            catch { }
            array = default;
            return false;
        }
        private bool _TryReadDateTimeValue(JsonElement element, out DateTime value)
        {
            try { value = _ReadDateTimeValue(element); return true; }
            catch { }
            value = default;
            return false;
        }
        private bool _TryReadDateTimeArray(JsonElement element, out DateTime[]? array)
        {
            try { array = _ReadDateTimeArray(element); return true; }
            catch { }
            array = default;
            return false;
        }
    }
    /// <summary>
    /// Writes one JSON value per instance onto a shared Utf8JsonWriter. Named writes build a single
    /// object, which the first name opens and Dispose closes. Unnamed writes emit a bare value. The
    /// two flags record which of these happened so that Dispose can close the object or supply an
    /// empty one.
    /// </summary>
    internal class RhinoCodeJsonWriter : IWriter, IDisposable
    {
        /// <summary>
        /// Does not own the Utf8JsonWriter: Dispose only closes what this instance opened and never
        /// flushes or disposes the underlying writer.
        /// </summary>
        public RhinoCodeJsonWriter(Utf8JsonWriter writer, JsonSerializerOptions options)
        {
            _writer = writer;
            _options = options;
        }
        private readonly Utf8JsonWriter _writer;
        private readonly JsonSerializerOptions _options;
        /// <summary>
        /// Set once any value is written, so that Dispose does not add an empty object after a bare
        /// value.
        /// </summary>
        private bool _value;
        /// <summary>
        /// True from the first named write until Dispose. While it is set, each value must follow a
        /// property name, so an unnamed write after a named one would place a value where the
        /// object expects a name.
        /// </summary>
        private bool _object;
        /// <summary>
        /// Each named write emits the property name, opening the object on first use, and then
        /// delegates to the unnamed write of the same kind for the value.
        /// </summary>
        public void WriteByte(string name, byte value) { _WriteProperty(name); WriteByte(value); }
        public void WriteByteArray(string name, IEnumerable<byte> array) { _WriteProperty(name); WriteByteArray(array); }
        public void WriteInt32(string name, int value) { _WriteProperty(name); WriteInt32(value); }
        public void WriteInt32Array(string name, IEnumerable<int> array) { _WriteProperty(name); WriteInt32Array(array); }
        public void WriteUInt32(string name, uint value) { _WriteProperty(name); WriteUInt32(value); }
        public void WriteUInt32Array(string name, IEnumerable<uint> array) { _WriteProperty(name); WriteUInt32Array(array); }
        public void WriteInt64(string name, long value) { _WriteProperty(name); WriteInt64(value); }
        public void WriteInt64Array(string name, IEnumerable<long> array) { _WriteProperty(name); WriteInt64Array(array); }
        public void WriteUInt64(string name, ulong value) { _WriteProperty(name); WriteUInt64(value); }
        public void WriteUInt64Array(string name, IEnumerable<ulong> array) { _WriteProperty(name); WriteUInt64Array(array); }
        public void WriteFloat(string name, float value) { _WriteProperty(name); WriteFloat(value); }
        public void WriteFloatArray(string name, IEnumerable<float> array) { _WriteProperty(name); WriteFloatArray(array); }
        public void WriteDouble(string name, double value) { _WriteProperty(name); WriteDouble(value); }
        public void WriteDoubleArray(string name, IEnumerable<double> array) { _WriteProperty(name); WriteDoubleArray(array); }
        public void WriteDecimal(string name, decimal value) { _WriteProperty(name); WriteDecimal(value); }
        public void WriteDecimalArray(string name, IEnumerable<decimal> array) { _WriteProperty(name); WriteDecimalArray(array); }
        public void WriteString(string name, string value) { _WriteProperty(name); WriteString(value); }
        public void WriteStringArray(string name, IEnumerable<string> array) { _WriteProperty(name); WriteStringArray(array); }
        public void WriteBoolean(string name, bool value) { _WriteProperty(name); WriteBoolean(value); }
        public void WriteBooleanArray(string name, IEnumerable<bool> array) { _WriteProperty(name); WriteBooleanArray(array); }
        public void WriteUri(string name, Uri value) { _WriteProperty(name); WriteUri(value); }
        public void WriteUriArray(string name, IEnumerable<Uri> array) { _WriteProperty(name); WriteUriArray(array); }
        public void WriteGuid(string name, Guid value) { _WriteProperty(name); WriteGuid(value); }
        public void WriteGuidArray(string name, IEnumerable<Guid> array) { _WriteProperty(name); WriteGuidArray(array); }
        public void WriteDateTime(string name, DateTime value) { _WriteProperty(name); WriteDateTime(value); }
        public void WriteDateTimeArray(string name, IEnumerable<DateTime> array) { _WriteProperty(name); WriteDateTimeArray(array); }
        public void WriteVersion(string name, Version value) { _WriteProperty(name); WriteVersion(value); }
        public void WriteVersionArray(string name, IEnumerable<Version> array) { _WriteProperty(name); WriteVersionArray(array); }
        public void WriteEnum<T>(string name, T value) where T : struct, Enum { _WriteProperty(name); WriteEnum(value); }
        public void WriteEnumArray<T>(string name, IEnumerable<T> array) where T : struct, Enum { _WriteProperty(name); WriteEnumArray(array); }
        /// <summary>
        /// Serializing with _options sends an ISerializable back through the factory, whose
        /// converter wraps this same Utf8JsonWriter in a new writer, so the nested object is
        /// written inline as this property's value.
        /// </summary>
        public void Write<T>(string name, T value) where T : ISerializable { _WriteProperty(name); _WriteValue(value); }
        public void WriteArray<T>(string name, IEnumerable<T> array) where T : ISerializable { _WriteProperty(name); _WriteValue(array); }
        /// <summary>
        /// Primitive values go through JsonSerializer with _options, so number formatting, string
        /// escaping and any custom converter for the type follow those options.
        /// </summary>
        public void WriteByte(byte value) => _WriteValue(value);
        public void WriteByteArray(IEnumerable<byte> array) => _WriteValue(array);
        public void WriteInt32(int value) => _WriteValue(value);
        public void WriteInt32Array(IEnumerable<int> array) => _WriteValue(array);
        public void WriteUInt32(uint value) => _WriteValue(value);
        public void WriteUInt32Array(IEnumerable<uint> array) => _WriteValue(array);
        public void WriteInt64(long value) => _WriteValue(value);
        public void WriteInt64Array(IEnumerable<long> array) => _WriteValue(array);
        public void WriteUInt64(ulong value) => _WriteValue(value);
        public void WriteUInt64Array(IEnumerable<ulong> array) => _WriteValue(array);
        public void WriteFloat(float value) => _WriteValue(value);
        public void WriteFloatArray(IEnumerable<float> array) => _WriteValue(array);
        public void WriteDouble(double value) => _WriteValue(value);
        public void WriteDoubleArray(IEnumerable<double> array) => _WriteValue(array);
        public void WriteDecimal(decimal value) => _WriteValue(value);
        public void WriteDecimalArray(IEnumerable<decimal> array) => _WriteValue(array);
        public void WriteString(string value) => _WriteValue(value);
        public void WriteStringArray(IEnumerable<string> array) => _WriteValue(array);
        public void WriteBoolean(bool value) => _WriteValue(value);
        public void WriteBooleanArray(IEnumerable<bool> array) => _WriteValue(array);
        /// <summary>
        /// Written as the Uri's string text; the reader converts it back with System.Text.Json's
        /// own Uri handling.
        /// </summary>
        public void WriteUri(Uri value) => _WriteValue(value.ToString());
        /// <summary>
        /// Loops over the elements instead of serializing the collection, so each item gets the
        /// same string form as a single WriteUri call; the Guid, DateTime, Version and enum arrays
        /// follow the same pattern. An empty sequence still writes [], and _value is set so that
        /// Dispose adds no object.
        /// </summary>
        public void WriteUriArray(IEnumerable<Uri> array)
        {
            _writer.WriteStartArray();
            foreach (var value in array)
                WriteUri(value);
            _writer.WriteEndArray();
            _value = true;
        }
        /// <summary>
        /// Written in the hyphenated 36-character form, lowercased; the reader parses it with the
        /// built-in Guid handling.
        /// </summary>
        public void WriteGuid(Guid value) => _WriteValue(value.ToString().ToLower());
        public void WriteGuidArray(IEnumerable<Guid> array)
        {
            _writer.WriteStartArray();
            foreach (var value in array)
                WriteGuid(value);
            _writer.WriteEndArray();
            _value = true;
        }
        /// <summary>
        /// The round-trip format is written with the invariant culture, so fractional seconds and
        /// the Kind of the value are kept.
        /// </summary>
        public void WriteDateTime(DateTime value) => _WriteValue(value.ToString("o", CultureInfo.InvariantCulture));
        public void WriteDateTimeArray(IEnumerable<DateTime> array)
        {
            _writer.WriteStartArray();
            foreach (var value in array)
                WriteDateTime(value);
            _writer.WriteEndArray();
            _value = true;
        }
        /// <summary>
        /// Written as Version.ToString renders it, with as many dot-separated components as the
        /// value defines, and read back by the built-in Version handling.
        /// </summary>
        public void WriteVersion(Version value) => _WriteValue(value.ToString());
        public void WriteVersionArray(IEnumerable<Version> array)
        {
            _writer.WriteStartArray();
            foreach (var value in array)
                WriteVersion(value);
            _writer.WriteEndArray();
            _value = true;
        }
        /// <summary>
        /// Writes the member name, or the EnumValueNameAttribute name when the member has one;
        /// writing directly bypasses _options, so no enum converter in the options changes the
        /// form. ToString gives digits for an undefined value and a comma list for combined flags,
        /// and GetField then finds no field, so 7 is written as "7".
        /// </summary>
        public void WriteEnum<T>(T value) where T : struct, Enum
        {
            var name = value.ToString();
            var field = typeof(T).GetField(name);
            if (field is not null)
            {
                var enumValueNameAttribute = field.GetCustomAttribute<EnumValueNameAttribute>();
                if (enumValueNameAttribute is not null)
                    name = enumValueNameAttribute.Name;
            }

            _writer.WriteStringValue(name);
            _value = true;
        }
        public void WriteEnumArray<T>(IEnumerable<T> array) where T : struct, Enum
        {
            _writer.WriteStartArray();
            foreach (var value in array)
                WriteEnum(value);
            _writer.WriteEndArray();
            _value = true;
        }
        public void Write<T>(T value) where T : ISerializable => _WriteValue(value);
        public void WriteArray<T>(IEnumerable<T> array) where T : ISerializable => _WriteValue(array);
        /// <summary>
        /// Shared by the primitive and ISerializable writes; setting _value tells Dispose that a
        /// bare value already stands.
        /// </summary>
        private void _WriteValue<T>(T value)
        {
            JsonSerializer.Serialize(_writer, value, _options);
            _value = true;
        }
        /// <summary>
        /// Opens the object only on the first call, so all named writes share one object; names are
        /// written as given, with no check for duplicates.
        /// </summary>
        private void _WriteProperty(string name)
        {
            if (!_object)
            {
                _writer.WriteStartObject();
                _object = true;
            }

            _writer.WritePropertyName(name);
        }
        /// <summary>
        /// Closes an open object; if nothing at all was written, it emits {} so that an
        /// ISerializable with no members still yields a JSON value. After a bare value it writes
        /// nothing. Every named write also sets _value, so once _object is reset a second Dispose
        /// does nothing.
        /// </summary>
        public void Dispose()
        {
            if (_object)
            {
                _writer.WriteEndObject();
                _object = false;
            }
            else if (!_value)
            {
                _writer.WriteStartObject();
                _writer.WriteEndObject();
            }
        }
    }
}
