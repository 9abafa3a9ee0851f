/*
 * Gives static entry points that turn JSON text or streams into readers, writers, elements or
 * typed values, and turn values back into JSON text. Every entry point first passes the caller's
 * options through BuildJsonSerializerOptions. That method returns a fresh copy with the default
 * converters added, so types that implement ISerializable are routed through JsonStreamFactory.
 * None of these methods hands out the shared DefaultJsonSerializerOptions object itself; each call
 * works on its own copy.
 */
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public static class JsonStream
  {
    /// <summary>
    /// Output is indented, properties whose value is null are left out when writing, and the
    /// factory converter handles ISerializable types.
    /// </summary>
    public static JsonSerializerOptions DefaultJsonSerializerOptions { get; } =
      new JsonSerializerOptions
      {
        Converters = { new JsonStreamFactory() },
        WriteIndented = true,
        DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
      };

    public static JsonStreamReader GetReader(string json, JsonSerializerOptions options = null)
    {
      return new JsonStreamReader(json, BuildJsonSerializerOptions(options));
    }

    public static JsonStreamWriter GetWriter(Stream stream, JsonSerializerOptions options = null)
    {
      JsonSerializerOptions opts = BuildJsonSerializerOptions(options);
      return new JsonStreamWriter(stream, opts);
    }

    public static TValue Read<TValue>(string json, JsonSerializerOptions options = null)
    {
      return JsonSerializer.Deserialize<TValue>(json, BuildJsonSerializerOptions(options));
    }

    public static string Write<T>(T data, JsonSerializerOptions options = null)
    {
      return JsonSerializer.Serialize(data, BuildJsonSerializerOptions(options));
    }

    public static JsonStreamElement ToElement(Stream stream, JsonSerializerOptions options = null)
    {
      using JsonDocument json = JsonDocument.Parse(stream);
      JsonElement root = json.RootElement;
      // The using declaration disposes the JsonDocument when this method returns. Clone gives the
      // element its own copy of the data, so it stays valid after that.
      return new JsonStreamElement(root.Clone(), BuildJsonSerializerOptions(options));
    }

    /// <summary>
    /// With null options the result is a plain copy of the defaults. Otherwise the caller's
    /// converters come first and the defaults are appended after them. System.Text.Json uses the
    /// first converter that accepts a type, so a caller's converter for an ISerializable type takes
    /// precedence over the factory.
    /// </summary>
    static JsonSerializerOptions BuildJsonSerializerOptions(JsonSerializerOptions options = null)
    {
      JsonSerializerOptions opts;
      if (options is null)
        opts = new JsonSerializerOptions(DefaultJsonSerializerOptions);
      else
      {
        // Copying leaves the caller's options object unchanged when the default converters are
        // added.
        opts = new JsonSerializerOptions(options);
        foreach (var converter in DefaultJsonSerializerOptions.Converters)
        {
          opts.Converters.Add(converter);
        }
      }
      return opts;
    }
  }
}
