/*
 * Decides which types use the ISerializable converter and builds a RhinoCodeSerializableConverter
 * closed over each such type, including interfaces and abstract types that are assignable to
 * ISerializable.
 */
using System;
using System.Text.Json.Serialization;

namespace Rhino.Runtime.Code.Serialization.Json
{
    public class RhinoCodeSerializableFactory : JsonConverterFactory
    {
        /// <inheritdoc />
        public override bool CanConvert(Type typeToConvert)
        {
            if (typeof(ISerializable).IsAssignableFrom(typeToConvert))
                return true;
            return false;
        }
        /// <inheritdoc />
        public override JsonConverter CreateConverter(Type typeToConvert, System.Text.Json.JsonSerializerOptions options)
        {
            if (typeof(ISerializable).IsAssignableFrom(typeToConvert))
                return Activator.CreateInstance(typeof(RhinoCodeSerializableConverter<>).MakeGenericType(typeToConvert)) as JsonConverter;
            // Reached only when this method is called directly for a type that CanConvert rejects,
            // since System.Text.Json calls CanConvert first.
            throw new Exception("Incompatible type \"" + typeToConvert.Name + "\"");
        }
    }
}
