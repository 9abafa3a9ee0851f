/*
 * Adapts each ISerializable type to System.Text.Json. Reading buffers the current JSON value into
 * a JsonElement and hands a RhinoCodeJsonReader over it to DataSerializerAttribute.Read; writing
 * hands a RhinoCodeJsonWriter over the same Utf8JsonWriter to DataSerializerAttribute.Write.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Rhino.Runtime.Code.Serialization.Json
{
    public class RhinoCodeSerializableConverter<TSerializable> : JsonConverter<TSerializable> where TSerializable : ISerializable
    {
        /// <inheritdoc />
        public override TSerializable Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            // Failures are rethrown as a plain Exception whose message carries the type and the
            // inner exception's full text, so a nested error gains one prefix for each level.
            try { return DataSerializerAttribute.Read<TSerializable>(new RhinoCodeJsonReader(JsonSerializer.Deserialize<JsonElement>(ref reader, options), options), typeToConvert); }
            catch (Exception exception) { throw new Exception($"Error reading object of type {typeToConvert} | {exception}"); }
        }
        /// <inheritdoc />
        public override void Write(Utf8JsonWriter writer, TSerializable value, JsonSerializerOptions options)
        {
            try
            {
                using var serializationWriter = new RhinoCodeJsonWriter(writer, options);
                DataSerializerAttribute.Write<TSerializable>(serializationWriter, value);
            }
            catch (Exception exception) { throw new Exception($"Error writing object of {value} | {exception}"); }
        }
    }
}
