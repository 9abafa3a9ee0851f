/*
 * Claims every type assignable to ISerializable and, through reflection, builds a
 * JsonStreamConverter closed over that exact type.
 */
using System;
using System.Text.Json.Serialization;
using System.Text.Json;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public class JsonStreamFactory : JsonConverterFactory
  {
    public override bool CanConvert(Type typeToConvert)
    {
      if (typeof(ISerializable).IsAssignableFrom(typeToConvert))
        return true;
      return false;
    }

    public override JsonConverter CreateConverter(Type typeToConvert, JsonSerializerOptions options)
    {
      if (typeof(ISerializable).IsAssignableFrom(typeToConvert))
        return Activator.CreateInstance(typeof(JsonStreamConverter<>).MakeGenericType(typeToConvert)) as JsonConverter;

      // Reached only when this method is called for a type that CanConvert would reject.
      throw new Exception($"Incompatible type \"{typeToConvert.Name}\"");
    }
  }
}
