/*
 * Pairs a JsonElement with the serializer options it should be read with, so that ToReader can
 * later rebuild a JsonStreamReader over it.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Rhino.Runtime.Code.Serialization.Json
{
  public class JsonStreamElement : Element
  {
    /// <summary>
    /// A default JsonElement has ValueKind Undefined. The options here are fresh defaults, not
    /// JsonStream's, so they carry no factory converter.
    /// </summary>
    public static JsonStreamElement Empty { get; } = new JsonStreamElement(new JsonElement(), new JsonSerializerOptions());

    /// <summary>
    /// Json element
    /// </summary>
    public JsonElement Element { get; }

    protected readonly JsonSerializerOptions m_options;
    public JsonStreamElement(JsonElement e, JsonSerializerOptions options)
    {
      m_options = options;
      Element = e;
    }

    public override IReader ToReader()
    {
      return new JsonStreamReader(Element, m_options);
    }
  }
}
