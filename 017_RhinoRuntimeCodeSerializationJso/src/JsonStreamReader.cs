/*
 * Reads named values from a single JsonElement, normally a JSON object, for the Reader
 * serialization API. Each named read looks up its key and then calls an element-level helper.
 * Generic values go through JsonSerializer with the stored options, DateTime values are parsed
 * from text, and enums accept either a member name or an EnumValueNameAttribute name. The Read*
 * methods let lookup and conversion exceptions propagate, while TryReadValue and the element-level
 * Try helpers return false with a default or null result. The array helpers skip elements that
 * fail instead of failing the whole array. Child readers and elements share this reader's options
 * instance.
 */
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Linq;
using System.Reflection;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public partial class JsonStreamReader : Reader
  {
    /// <summary>
    /// The JSON value this reader works on; it is never replaced, and child readers get elements
    /// taken from it.
    /// </summary>
    protected readonly JsonElement m_e;
    protected readonly JsonSerializerOptions m_options;
    public JsonStreamReader(JsonElement element, JsonSerializerOptions options)
    {
      m_e = element;
      m_options = options;
    }

    public JsonStreamReader(string json, JsonSerializerOptions options) :
      this(ReadJson(json), options)
    { }

    /// <summary>
    /// Returns the parsed root element without cloning it. JsonDocument.Parse throws JsonException
    /// on invalid text, so the string constructor throws too.
    /// </summary>
    protected static JsonElement ReadJson(string json)
    {
      JsonDocument doc = JsonDocument.Parse(json);
      return doc.RootElement;
    }

    public JsonElement GetElement()
    {
      return m_e;
    }

    // Container methods

    public override IPrimReader<T> ToPrimitive<T>() => new PrimReader<T>(this);
    public override IPrimArrayReader<T> ToPrimitiveArray<T>() => new PrimArrayReader<T>(this);
    public override ISingleReader<T> ToSingle<T>() => new SingleReader<T>(this);
    public override IArrayReader<T> ToArray<T>() => new ArrayReader<T>(this);
    /// <summary>
    /// The new element shares this reader's JsonElement and options instance; neither is copied.
    /// </summary>
    public override Element ToElement() => new JsonStreamElement(m_e,m_options);

    public override IEnumerable<string> GetKeys()
    {
      // Arrays, scalars and undefined elements yield no keys instead of throwing.
      if (m_e.ValueKind != JsonValueKind.Object)
        yield break;
      
      foreach (JsonProperty prop in m_e.EnumerateObject())
      {
        yield return prop.Name;
      }
    }

    /// <summary>
    /// TryGetProperty throws InvalidOperationException when m_e is not a JSON object, so this
    /// returns false only for a missing key on an object.
    /// </summary>
    public override bool TryGetReader(string name, out IReader reader)
    {
      reader = null;
      if (m_e.TryGetProperty(name, out JsonElement element))
      {
        reader = new JsonStreamReader(element, m_options);
        return true;
      }
      return false;
    }
    /// <summary>
    /// GetProperty throws KeyNotFoundException when the key is missing.
    /// </summary>
    public override IReader GetReader(string name) => new JsonStreamReader(m_e.GetProperty(name), m_options);

    public override bool TryGetElement(string name, out Element element)
    {
      element = null;
      if (m_e.TryGetProperty(name, out JsonElement property))
      {
        element = new JsonStreamElement(property,m_options);
        return true;
      }
      return false;
    }
    public override Element GetElement(string name) =>
      new JsonStreamElement(m_e.GetProperty(name), m_options);

    // THROW METHODS

    // Primitives

    public override byte ReadByte(string name) => ReadValue<byte>(name);
    /// <summary>
    /// Reads element by element through ReadArrayValue, so it expects a JSON array of numbers. A
    /// base64 string, the form JsonSerializer uses for byte arrays, makes GetArrayLength throw.
    /// </summary>
    public override byte[] ReadByteArray(string name) => ReadArrayValue<byte>(name);

    public override int ReadInt32(string name) => ReadValue<int>(name);
    public override int[] ReadInt32Array(string name) => ReadArrayValue<int>(name);

    public override uint ReadUInt32(string name) => ReadValue<uint>(name);
    public override uint[] ReadUInt32Array(string name) => ReadArrayValue<uint>(name);

    public override long ReadInt64(string name) => ReadValue<long>(name);
    public override long[] ReadInt64Array(string name) => ReadArrayValue<long>(name);

    public override ulong ReadUInt64(string name) => ReadValue<ulong>(name);
    public override ulong[] ReadUInt64Array(string name) => ReadArrayValue<ulong>(name);

    public override float ReadFloat(string name) => ReadValue<float>(name);
    public override float[] ReadFloatArray(string name) => ReadArrayValue<float>(name);

    public override double ReadDouble(string name) => ReadValue<double>(name);
    public override double[] ReadDoubleArray(string name) => ReadArrayValue<double>(name);

    /// <summary>
    /// A JSON null comes back as a null string.
    /// </summary>
    public override string ReadString(string name) => ReadValue<string>(name);
    public override string[] ReadStringArray(string name) => ReadArrayValue<string>(name);

    public override bool ReadBoolean(string name) => ReadValue<bool>(name);
    public override bool[] ReadBooleanArray(string name) => ReadArrayValue<bool>(name);

    public override Uri ReadUri(string name) => ReadValue<Uri>(name);
    public override Uri[] ReadUriArray(string name) => ReadArrayValue<Uri>(name);

    public override Guid ReadGuid(string name) => ReadValue<Guid>(name);
    public override Guid[] ReadGuidArray(string name) => ReadArrayValue<Guid>(name);

    /// <summary>
    /// Uses the text parser below, which also accepts non-ISO text in the current culture, rather
    /// than the serializer's built-in DateTime handling.
    /// </summary>
    public override DateTime ReadDateTime(string name) => ReadDateTimeValue(name);
    public override DateTime[] ReadDateTimeArray(string name) => ReadDateTimeArrayValue(name);

    public override Version ReadVersion(string name) => ReadValue<Version>(name);
    public override Version[] ReadVersionArray(string name) => ReadArrayValue<Version>(name);

    /// <summary>
    /// Enums are matched by name instead of going through the serializer.
    /// </summary>
    public override T ReadEnum<T>(string name) => ReadEnumValue<T>(name);
    public override T[] ReadEnumArray<T>(string name) => ReadEnumArrayValue<T>(name);

    // Serializable

    public override T Read<T>(string name) => ReadValue<T>(name);
    public override T[] ReadArray<T>(string name) => ReadArrayValue<T>(name);

    /// <summary>
    /// Fills the existing instance in place instead of creating a new one. It throws when the key
    /// is missing, and the child reader is disposed after value.Read finishes.
    /// </summary>
    public override void Read<T>(string key, T value)
    {
      using IReader ir = GetReader(key);
      value.Read(ir);
    }

    // TRY METHODS

    public override bool TryReadByte(string name, out byte value) => TryReadValue(name, out value);
    public override bool TryReadByteArray(string name, out byte[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadInt32(string name, out int value) => TryReadValue(name, out value);
    public override bool TryReadInt32Array(string name, out int[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadUInt32(string name, out uint value) => TryReadValue(name, out value);
    public override bool TryReadUInt32Array(string name, out uint[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadInt64(string name, out long value) => TryReadValue(name, out value);
    public override bool TryReadInt64Array(string name, out long[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadUInt64(string name, out ulong value) => TryReadValue(name, out value);
    public override bool TryReadUInt64Array(string name, out ulong[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadFloat(string name, out float value) => TryReadValue(name, out value);
    public override bool TryReadFloatArray(string name, out float[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadDouble(string name, out double value) => TryReadValue(name, out value);
    public override bool TryReadDoubleArray(string name, out double[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadString(string name, out string value) => TryReadValue(name, out value);
    public override bool TryReadStringArray(string name, out string[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadBoolean(string name, out bool value) => TryReadValue(name, out value);
    public override bool TryReadBooleanArray(string name, out bool[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadUri(string name, out Uri value) => TryReadValue(name, out value);
    public override bool TryReadUriArray(string name, out Uri[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadGuid(string name, out Guid value) => TryReadValue(name, out value);
    public override bool TryReadGuidArray(string name, out Guid[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadDateTime(string name, out DateTime value) => TryReadDateTimeValue(name, out value);
    public override bool TryReadDateTimeArray(string name, out DateTime[] array) => TryReadDateTimeArrayValue(name, out array);

    public override bool TryReadVersion(string name, out Version value) => TryReadValue(name, out value);
    public override bool TryReadVersionArray(string name, out Version[] array) => TryReadArrayValue(name, out array);

    public override bool TryReadEnum<T>(string name, out T value) => TryReadEnumValue(name, out value);
    public override bool TryReadEnumArray<T>(string name, out T[] array) => TryReadEnumArrayValue(name, out array);

    public override bool TryRead<T>(string name, out T value) => TryReadValue(name, out value);
    public override bool TryReadArray<T>(string name, out T[] array) => TryReadArrayValue(name, out array);

    /// <summary>
    /// Returns false only when the key is absent. Exceptions thrown by value.Read are not caught
    /// here.
    /// </summary>
    public override bool TryRead<T>(string key, T value)
    {
      if (TryGetReader(key, out IReader ir))
      {
        using (ir)
        {
          value.Read(ir);
        }
        return true;
      }
      return false;
    }

    // Internal

    // Objects

    protected bool TryReadValue<T>(string name, out T value)
    {
      // The property lookup sits inside the try here, unlike the other named Try helpers, so a
      // non-object m_e gives false instead of an InvalidOperationException.
      try
      {
        if (m_e.TryGetProperty(name, out JsonElement element))
          return TryReadValue(element, out value);
      }
      catch { }
      value = default;
      return false;
    }

    protected bool TryReadArrayValue<T>(string name, out T[] array)
    {
      // A property that is present but not an array gives false, because GetArrayLength throws
      // inside the element-level helper's try.
      if (m_e.TryGetProperty(name, out JsonElement element))
        return TryReadArrayValue(element, out array);

      array = null;
      return false;
    }

    protected bool TryReadEnumValue<T>(string name, out T value) where T: struct, Enum
    {
      if (m_e.TryGetProperty(name, out JsonElement element))
        return TryReadEnumValue(element, out value);

      value = default;
      return false;
    }

    protected bool TryReadEnumArrayValue<T>(string name, out T[] array) where T : struct, Enum
    {
      if (m_e.TryGetProperty(name, out JsonElement element))
        return TryReadEnumArrayValue(element, out array);

      array = null;
      return false;
    }

    // Datetime

    protected bool TryReadDateTimeValue(string name, out DateTime value)
    {
      if (m_e.TryGetProperty(name, out JsonElement element))
        return TryReadDateTimeValue(element, out value);

      value = default;
      return false;
    }

    protected bool TryReadDateTimeArrayValue(string name, out DateTime[] array)
    {
      if (m_e.TryGetProperty(name, out JsonElement element))
        return TryReadDateTimeArray(element, out array);

      array = null;
      return false;
    }

    // Dispatch to each element

    // Objects

    protected bool TryReadValue<T>(JsonElement element, out T value)
    {
      // Any exception from lookup or deserialization is turned into a false result.
      try
      {
        value = ReadValue<T>(element);
        return true;
      }
      catch { }
      value = default;
      return false;
    }

    protected bool TryReadArrayValue<T>(JsonElement element, out T[] array)
    {
      try
      {
        // Elements that fail are dropped, so this can return true with fewer items than the JSON
        // array holds.
        array = ReadArrayValue<T>(element);
        return true;
      }
      catch { }
      array = null;
      return false;
    }
    protected bool TryReadDateTimeValue(JsonElement element, out DateTime value)
    {
      try
      {
        value = ReadDateTimeValue(element);
        return true;
      }
      catch { }
      value = default;
      return false;
    }

    protected bool TryReadDateTimeArray(JsonElement element, out DateTime[] array)
    {
      try
      {
        array = ReadDateTimeArrayValue(element);
        return true;
      }
      catch { }
      array = null;
      return false;
    }


    protected bool TryReadEnumValue<T>(JsonElement element, out T value) where T : struct, Enum
    {
      try
      {
        value = ReadEnumValue<T>(element);
        return true;
      }
      catch { }
      value = default;
      return false;
    }

    protected bool TryReadEnumArrayValue<T>(JsonElement element, out T[] array) where T : struct, Enum
    {
      try
      {
        array = ReadEnumArrayValue<T>(element);
        return true;
      }
      catch { }
      array = null;
      return false;
    }
    
    // CATCH VALUES

    // Generic

    protected T ReadValue<T>()
    {
      // Reads the whole element this reader wraps; the container proxies use it instead of a named
      // property.
      return ReadValue<T>(m_e);
    }
    protected T ReadValue<T>(string name)
    {
      // GetProperty throws KeyNotFoundException for a missing key and InvalidOperationException
      // when m_e is not an object.
      return ReadValue<T>(m_e.GetProperty(name));
    }

    // Generic array

    protected T[] ReadArrayValue<T>()
    {
      return ReadArrayValue<T>(m_e);
    }

    protected T[] ReadArrayValue<T>(string name)
    {
      return ReadArrayValue<T>(m_e.GetProperty(name));
    }

    // Enum value
    protected T ReadEnumValue<T>() where T : struct, Enum
    {
      return ReadEnumValue<T>(m_e);
    }
    protected T ReadEnumValue<T>(string name) where T : struct, Enum
    {
      return ReadEnumValue<T>(m_e.GetProperty(name));
    }

    // Enum array
    protected T[] ReadEnumArrayValue<T>() where T : struct, Enum
    {
      return ReadEnumArrayValue<T>(m_e);
    }

    protected T[] ReadEnumArrayValue<T>(string name) where T : struct, Enum
    {
      return ReadEnumArrayValue<T>(m_e.GetProperty(name));
    }

    // Datetime value

    protected DateTime ReadDateTimeValue()
    {
      return ReadDateTimeValue(m_e);
    }
    protected DateTime[] ReadDateTimeArrayValue()
    {
      return ReadDateTimeArrayValue(m_e);
    }


    protected DateTime ReadDateTimeValue(string name)
    {
      return ReadDateTimeValue(m_e.GetProperty(name));
    }

    protected DateTime[] ReadDateTimeArrayValue(string name)
    {
      return ReadDateTimeArrayValue(m_e.GetProperty(name));
    }

    // Dispatch to each element

    // Objects

    protected DateTime ReadDateTimeValue(JsonElement element)
    {
      // Round-trip text keeps its Kind and reads the same under any culture; other text is parsed
      // with the current culture. A JSON null gives a null string, which makes Parse throw.
      return DateTime.Parse(element.GetString(), System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.RoundtripKind);
    }

    protected DateTime[] ReadDateTimeArrayValue(JsonElement element)
    {
      List<DateTime> list = new List<DateTime>();
      // GetArrayLength throws for anything that is not an array, which fails the whole call.
      // Entries that fail to parse, such as null, numbers or bad text, are skipped. For example,
      // an array holding the number 5 and one valid date string yields a one-item array.
      for (int i = 0; i < element.GetArrayLength(); i++)
      {
        try
        {
          list.Add(ReadDateTimeValue(element[i]));
        }
        catch { }
      }
      return list.ToArray();
    }

    // Enum value

    protected T ReadEnumValue<T>(JsonElement element) where T : struct, Enum
    {
      // The raw text is deserialized as a string, so a numeric enum stored as a JSON number such
      // as 2 throws here. Enum values must therefore be stored as JSON strings.
      string text = JsonSerializer.Deserialize<string>(element.GetRawText(), m_options);

      // Enum.TryParse is case-sensitive and also accepts numeric text and comma-separated flag
      // names. For example, "Red" matches member Red, but "red" falls through to the attribute
      // search.
      if (Enum.TryParse<T>(text, out T result))
      {
        return result;
      }
      foreach (var field in typeof(T).GetFields())
      {
        // The match must be an exact string match on the attribute's Name; fields without the
        // attribute are skipped.
        if (field?.GetCustomAttribute<EnumValueNameAttribute>() is EnumValueNameAttribute attr &&
          attr.Name == text)
        {
          // An enum member is a static field, so GetValue(null) returns its boxed value.
          return (T)field.GetValue(null);
        }
      }
      throw new Exception($"Can not read enum value {text} in enum type {typeof(T)}");
    }

    // Enum array

    protected T[] ReadEnumArrayValue<T>(JsonElement element) where T : struct, Enum
    {
      List<T> list = new List<T>();
      for (int i = 0; i < element.GetArrayLength(); i++)
      {
        try
        {
          list.Add(ReadEnumValue<T>(element[i]));
        }
        catch { }
      }
      return list.ToArray();
    }

    // Generic

    protected T ReadValue<T>(JsonElement element)
    {
      // GetRawText produces the value's JSON text, which is parsed again with m_options. When the
      // options came from JsonStream they carry the factory converter, so ISerializable types are
      // read through JsonStreamConverter.
      return JsonSerializer.Deserialize<T>(element.GetRawText(), m_options);
    }

    protected T[] ReadArrayValue<T>(JsonElement element)
    {
      List<T> list = new List<T>();
      // For example, the JSON array [1, true, 3] read as int gives {1, 3}, because the true entry
      // throws and is skipped.
      for (int i = 0; i < element.GetArrayLength(); i++)
      {
        try
        {
          list.Add(ReadValue<T>(element[i]));
        }
        catch { }
      }
      return list.ToArray();
    }

  }
}
