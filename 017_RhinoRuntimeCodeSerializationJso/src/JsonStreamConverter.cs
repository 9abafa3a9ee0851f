/*
 * Converts a single ISerializable type for System.Text.Json; JsonStreamFactory creates one per
 * concrete type. Read buffers the current JSON value as a JsonElement and passes a
 * JsonStreamReader over it to DataSerializerAttribute.Read. Write wraps the Utf8JsonWriter in a
 * JsonStreamWriter for DataSerializerAttribute.Write. In both directions, failures are rethrown as
 * a plain Exception whose message includes the original exception text.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public class JsonStreamConverter<TSerializable> : JsonConverter<TSerializable> where TSerializable : ISerializable
  {
    public override TSerializable Read(
      ref Utf8JsonReader reader,
      Type typeToConvert,
      JsonSerializerOptions options)
    {
      try
      {
        // Deserializing to JsonElement consumes the whole current value, which leaves the reader
        // where System.Text.Json expects it after a converter's Read.
        JsonElement obj = JsonSerializer.Deserialize<JsonElement>(ref reader, options);
        IReader archive = new JsonStreamReader(obj, options);
        return DataSerializerAttribute.Read<TSerializable>(archive, typeToConvert);
      }
      catch (Exception e)
      {
        throw new Exception($"Error reading object of type {typeToConvert} | {e}");
      }
    }

    public override void Write(
      Utf8JsonWriter writer,
      TSerializable value,
      JsonSerializerOptions options)
    {
      try
      {
        using JsonStreamWriter archive = new JsonStreamWriter(writer, options);
        DataSerializerAttribute.Write<TSerializable>(archive, value);
      }
      catch (Exception e)
      {
        throw new Exception($"Error writing object of {value} | {e}");
      }
    }
  }
}
