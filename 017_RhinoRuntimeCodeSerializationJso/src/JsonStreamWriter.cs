/*
 * Writes serialized data as JSON, either to a stream or to an existing Utf8JsonWriter, behind the
 * Writer base class. On its first write, each JsonStreamWriter instance commits to one shape.
 * Keyed writes open a JSON object, while the To... methods hand out a proxy that writes one bare
 * value, and mixing the two throws. Keyed writes emit the property name, then send the value
 * through shared helpers. Those helpers give Guid, Uri, enum, DateTime and Version a text form and
 * pass everything else to JsonSerializer with the stored options. GetWriter nests a child writer
 * on the same Utf8JsonWriter, and disposing a writer closes its open object, or writes {} if
 * nothing was written, then flushes.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Reflection;
using System.Collections.Generic;
using System.Linq;
using System.Buffers;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public class JsonStreamWriter : Writer
  {
    /// <summary>
    /// Adapts a Stream to the IBufferWriter&lt;byte&gt; that Utf8JsonWriter needs. It keeps one
    /// reusable scratch buffer and pushes bytes straight to the stream on each Advance, with no
    /// extra buffering of its own.
    /// </summary>
    protected class StreamBufferWriter : IBufferWriter<byte>
    {
      protected readonly Stream m_stream;
      /// <summary>
      /// Starts at 4096 bytes and only ever grows. A request larger than the current length
      /// replaces it with an array of exactly the requested size, for example a hint of 10000 gives
      /// a 10000-byte buffer.
      /// </summary>
      protected byte[] m_buffer = new byte[4096];

      public StreamBufferWriter(Stream stream)
      {
        m_stream = stream;
      }

      /// <summary>
      /// The caller has filled the first count bytes of the span or memory it was last handed, so
      /// those bytes are copied to the stream at once.
      /// </summary>
      public void Advance(int count)
      {
        m_stream.Write(m_buffer, 0, count);
      }

      /// <summary>
      /// Always hands back the whole buffer from offset 0, never a slice past earlier output. This
      /// works because Advance has already written the previous bytes out to the stream.
      /// </summary>
      public Memory<byte> GetMemory(int sizeHint = 0)
      {
        if(sizeHint > m_buffer.Length)
          m_buffer = new byte[sizeHint];
        return m_buffer;
      }

      /// <summary>
      /// Same growth rule as GetMemory, so a hint of 0 or anything up to the current length reuses
      /// the existing array.
      /// </summary>
      public Span<byte> GetSpan(int sizeHint = 0)
      {
        if(sizeHint > m_buffer.Length)
          m_buffer = new byte[sizeHint];
        return m_buffer;
      }
    }

    protected readonly JsonSerializerOptions m_options;
    protected readonly Utf8JsonWriter m_writer;

    /// <summary>
    /// Shape of this writer. Null means nothing has been written yet, true means an object was
    /// opened by a keyed write, and false means a single primitive value was claimed through a
    /// To... method.
    /// </summary>
    protected bool? m_isObject;

    /// <summary>
    /// Wraps a writer owned elsewhere. GetWriter uses this to let a nested writer emit into the
    /// same JSON output, and each new instance starts with no shape.
    /// </summary>
    public JsonStreamWriter(Utf8JsonWriter writer, JsonSerializerOptions options)
    {
      m_options = options;
      m_writer = writer;
    }

    /// <summary>
    /// Builds its own Utf8JsonWriter over the stream, taking its encoder, indentation and depth
    /// limit from the serializer options.
    /// </summary>
    public JsonStreamWriter(Stream stream, JsonSerializerOptions options)
    {
      m_options = options;
      m_writer = CreateWriter(stream, options);
    }

    /// <summary>
    /// Single-value proxy returned by ToPrimitive. It picks a text form for special types and
    /// otherwise defers to JsonSerializer.
    /// </summary>
    protected class PrimWriter<T> : ProxyWriter<JsonStreamWriter>, IPrimWriter<T>
    {
      public PrimWriter(JsonStreamWriter writer) : base(writer)
      {
      }

      public void Write(T value)
      {
        var type = typeof(T);

        // The same string forms as the array writer below.
        if (type.IsEnum)
        {
          m_writer.WriteEnumValue(value);
          return;
        }

        // Guid and Uri are matched on the runtime value rather than on T, so a null Uri skips this
        // branch and falls through to the later checks.
        if (value is Guid guid)
        {
          m_writer.WriteGuidValue(guid);
          return;
        }

        if (value is Uri uri)
        {
          m_writer.WriteUriValue(uri);
          return;
        }

        if (typeof(DateTime).IsAssignableFrom(type) || typeof(Version).IsAssignableFrom(type))
        {
          m_writer.WriteReprValue(value);
          return;
        }

        m_writer.WriteValue(value);
      }
    }

    protected class PrimArrayWriter<T> : ProxyWriter<JsonStreamWriter>, IPrimArrayWriter<T>
    {
      public PrimArrayWriter(JsonStreamWriter writer) : base(writer)
      {
      }

      /// <summary>
      /// Array counterpart of PrimWriter. The element type T alone selects the branch, so every
      /// element gets the same treatment.
      /// </summary>
      public void WriteArray(IEnumerable<T> array)
      {
        var type = typeof(T);

        if (type.IsEnum)
        {
          m_writer.WriteEnumArrayValue(array);
          return;
        }

        if (typeof(Guid).IsAssignableFrom(type))
        {
          m_writer.WriteGuidArrayValue(array.Cast<Guid>());
          return;
        }

        if (typeof(Uri).IsAssignableFrom(type))
        {
          m_writer.WriteUriArrayValue(array.Cast<Uri>());
          return;
        }

        // DateTime and Version are written as text: dates in the round-trip format, versions with
        // ToString.
        if (typeof(DateTime).IsAssignableFrom(type) || typeof(Version).IsAssignableFrom(type))
        {
          m_writer.WriteReprArrayValue(array);
          return;
        }

        m_writer.WriteArrayValue(array);
      }
    }

    protected class SingleWriter<T> : ProxyWriter<JsonStreamWriter>, ISingleWriter<T> where T : ISerializable
    {
      public SingleWriter(JsonStreamWriter writer) : base(writer)
      {
      }

      public virtual void Write(T value)
      {
        m_writer.WriteValue(value);
      }
    }

    protected class ArrayWriter<T> : ProxyWriter<JsonStreamWriter>, IArrayWriter<T> where T : ISerializable
    {
      public ArrayWriter(JsonStreamWriter writer) : base(writer)
      {
      }

      public void WriteArray(IEnumerable<T> array)
      {
        m_writer.WriteArrayValue(array);
      }
    }

    protected class ElementWriter : ProxyWriter<JsonStreamWriter>, IElementWriter
    {
      public ElementWriter(JsonStreamWriter writer) : base(writer)
      {
      }

      public void Write(Element element)
      {
        m_writer.WriteElementValue(element);
      }
    }

    /// <summary>
    /// The Guid, Uri, enum and repr array helpers write the brackets themselves and format each
    /// element with the matching single-value helper. For example, two Guids become a JSON array of
    /// two lowercase strings.
    /// </summary>
    protected void WriteGuidArrayValue(IEnumerable<Guid> array)
    {
      m_writer.WriteStartArray();
      foreach (var i in array)
        WriteGuidValue(i);
      m_writer.WriteEndArray();
    }

    protected void WriteUriArrayValue(IEnumerable<Uri> array)
    {
      m_writer.WriteStartArray();
      foreach (var i in array)
        WriteUriValue(i);
      m_writer.WriteEndArray();
    }

    protected void WriteEnumArrayValue<T>(IEnumerable<T> array)
    {
      m_writer.WriteStartArray();
      foreach (var i in array)
        WriteEnumValue(i);
      m_writer.WriteEndArray();
    }

    protected void WriteReprArrayValue<T>(IEnumerable<T> array)
    {
      m_writer.WriteStartArray();
      foreach (var i in array)
        WriteReprValue(i);
      m_writer.WriteEndArray();
    }

    /// <summary>
    /// Non-special values and arrays go through JsonSerializer with the stored options, so
    /// converters and naming policies configured there apply.
    /// </summary>
    protected void WriteArrayValue<T>(IEnumerable<T> array)
    {
      JsonSerializer.Serialize(m_writer, array, m_options);
    }

    protected void WriteGuidValue(Guid value)
    {
      m_writer.WriteStringValue(value.ToString().ToLower());
    }

    protected void WriteUriValue(Uri value)
    {
      m_writer.WriteStringValue(value.ToString());
    }

    /// <summary>
    /// Writes the enum's name, replaced by the EnumValueNameAttribute name when that member carries
    /// one. When ToString yields text that is not a single field name, such as a combined flags
    /// value, GetField returns null and that text is written unchanged.
    /// </summary>
    protected void WriteEnumValue<T>(T value)
    {
      var name = value.ToString();
      var field = typeof(T).GetField(name);
      if(field is not null)
      {
        var attrib = field.GetCustomAttribute<EnumValueNameAttribute>();
        if(attrib is not null)
        {
          name = attrib.Name;
        }
      }
      m_writer.WriteStringValue(name);
    }

    protected void WriteReprValue<T>(T value)
    {
      // The "o" format gives a culture-independent round-trip date text. Any other type, such as
      // Version, uses its own ToString.
      m_writer.WriteStringValue(value is DateTime date ? date.ToString("o", System.Globalization.CultureInfo.InvariantCulture) : value.ToString());
    }

    protected void WriteValue<T>(T value)
    {
      JsonSerializer.Serialize(m_writer, value, m_options);
    }

    /// <summary>
    /// Only elements read from JSON carry a JsonElement to copy. Any other Element kind writes
    /// nothing here, which after a property name leaves that property without a value.
    /// </summary>
    protected void WriteElementValue(Element element)
    {
      if (element is not JsonStreamElement jsonElement)
        return;

      jsonElement.Element.WriteTo(m_writer);
    }

    /// <summary>
    /// Claims this writer for one bare value. A second claim throws WriterIsPrimitiveException, and
    /// a claim after keyed writes throws WriterIsObjectException.
    /// </summary>
    protected void EnsureIsNotObject()
    {
      if (m_isObject.HasValue)
      {
        if (m_isObject.Value)
          throw new WriterIsObjectException("Can not write primitive value directly to an object. Write value with a key instead.");
        throw new WriterIsPrimitiveException("Only one write is supported when writing primitives");
      }
      m_isObject = false;
    }

    /// <summary>
    /// The first keyed write opens the object with "{", and later ones reuse it. Writing
    /// {"a":1,"b":"x"} takes two keyed calls, then Dispose adds the closing brace.
    /// </summary>
    protected void EnsureIsObject()
    {
      if (m_isObject.HasValue)
      {
        if (m_isObject.Value)
          return;

        throw new SerializationException("Can not write properties for a primitive value");
      }
      m_isObject = true;
      m_writer.WriteStartObject();
    }

    /// <summary>
    /// Every keyed Write* method starts here, so the object is opened before the first name, and
    /// keys on a primitive writer fail.
    /// </summary>
    protected void SafeWriteProperty(string name)
    {
      EnsureIsObject();
      m_writer.WritePropertyName(name);
    }

    /// <summary>
    /// Each To... method claims the primitive shape before handing out its proxy. Only one of them
    /// can succeed per writer instance.
    /// </summary>
    public override IPrimWriter<T> ToPrimitive<T>()
    {
      EnsureIsNotObject();
      return new PrimWriter<T>(this);
    }

    public override IPrimArrayWriter<T> ToPrimitiveArray<T>()
    {
      EnsureIsNotObject();
      return new PrimArrayWriter<T>(this);
    }

    public override ISingleWriter<T> ToSingle<T>()
    {
      EnsureIsNotObject();
      return new SingleWriter<T>(this);
    }

    public override IArrayWriter<T> ToArray<T>()
    {
      EnsureIsNotObject();
      return new ArrayWriter<T>(this);
    }

    public override IElementWriter ToElement()
    {
      EnsureIsNotObject();
      return new ElementWriter(this);
    }

    /// <summary>
    /// The StreamBufferWriter is not kept or disposed here, and the stream stays owned by the
    /// caller.
    /// </summary>
    protected static Utf8JsonWriter CreateWriter(Stream stream, JsonSerializerOptions options)
    {
      var writer = new StreamBufferWriter(stream);
      return new Utf8JsonWriter(writer, new JsonWriterOptions
      {
        Encoder = options.Encoder,
        Indented = options.WriteIndented,
        MaxDepth = options.MaxDepth
      });
    }



    /// <summary>
    /// Completes this writer's JSON on disposal. An opened object gets its closing brace, a
    /// primitive needs nothing, and an untouched writer emits {} so the output or the enclosing
    /// property still holds a value.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (m_isObject.HasValue)
        {
          if (m_isObject.Value)
            m_writer.WriteEndObject();
        }
        else
        {
          m_writer.WriteStartObject();
          m_writer.WriteEndObject();
        }

        // Flushing pushes pending bytes through Advance to the stream, and the shape is then reset
        // to null.
        m_writer.Flush();
        m_isObject = null;

      }
      base.Dispose(disposing);
    }


    /// <summary>
    /// Writes the key into this object, then returns a child that shares the same Utf8JsonWriter.
    /// The child's output becomes the key's value, and the child should be disposed before this
    /// writer writes its next key.
    /// </summary>
    public override IWriter GetWriter(string key)
    {
      SafeWriteProperty(key);
      return new JsonStreamWriter(m_writer, m_options);
    }

    /// <summary>
    /// Numeric, string and boolean keys, and their arrays, all take the JsonSerializer path through
    /// WriteValue.
    /// </summary>
    public override void WriteByte(string key, byte value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteByteArray(string key, IEnumerable<byte> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteInt32(string key, int value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteInt32Array(string key, IEnumerable<int> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteUInt32(string key, uint value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteUInt32Array(string key, IEnumerable<uint> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteInt64(string key, long value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteInt64Array(string key, IEnumerable<long> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteUInt64(string key, ulong value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteUInt64Array(string key, IEnumerable<ulong> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteFloat(string key, float value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteFloatArray(string key, IEnumerable<float> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteDouble(string key, double value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteDoubleArray(string key, IEnumerable<double> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteDecimal(string key, decimal value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteDecimalArray(string key, IEnumerable<decimal> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteString(string key, string value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteStringArray(string key, IEnumerable<string> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    public override void WriteBoolean(string key, bool value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteBooleanArray(string key, IEnumerable<bool> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    /// <summary>
    /// Uri, Guid, DateTime, Version and enum keys reuse the same text helpers as the primitive
    /// proxies, so keyed and bare values share one format.
    /// </summary>
    public override void WriteUri(string key, Uri value)
    {
      SafeWriteProperty(key);
      WriteUriValue(value);
    }

    public override void WriteUriArray(string key, IEnumerable<Uri> array)
    {
      SafeWriteProperty(key);
      WriteUriArrayValue(array);
    }

    public override void WriteGuid(string key, Guid value)
    {
      SafeWriteProperty(key);
      WriteGuidValue(value);
    }

    public override void WriteGuidArray(string key, IEnumerable<Guid> array)
    {
      SafeWriteProperty(key);
      WriteGuidArrayValue(array);
    }

    public override void WriteDateTime(string key, DateTime value)
    {
      SafeWriteProperty(key);
      WriteReprValue(value);
    }

    public override void WriteDateTimeArray(string key, IEnumerable<DateTime> array)
    {
      SafeWriteProperty(key);
      WriteReprArrayValue(array);
    }

    public override void WriteVersion(string key, Version value)
    {
      SafeWriteProperty(key);
      WriteReprValue(value);
    }

    public override void WriteVersionArray(string key, IEnumerable<Version> array)
    {
      SafeWriteProperty(key);
      WriteReprArrayValue(array);
    }

    public override void WriteEnum<T>(string key, T value)
    {
      SafeWriteProperty(key);
      WriteEnumValue(value);
    }

    public override void WriteEnumArray<T>(string key, IEnumerable<T> array)
    {
      SafeWriteProperty(key);
      WriteEnumArrayValue(array);
    }

    /// <summary>
    /// General values and arrays are handed to JsonSerializer with the stored options.
    /// </summary>
    public override void Write<T>(string key, T value)
    {
      SafeWriteProperty(key);
      WriteValue(value);
    }

    public override void WriteArray<T>(string key, IEnumerable<T> array)
    {
      SafeWriteProperty(key);
      WriteValue(array);
    }

    /// <summary>
    /// Copies a previously read JSON element verbatim under the key.
    /// </summary>
    public override void WriteElement(string key, Element element)
    {
      SafeWriteProperty(key);
      WriteElementValue(element);
    }
  }
}
