/*
 * Declares an internal contract whose single method takes a System.Text.Json JsonElement to write.
 */
using System.Text.Json;

#nullable enable

namespace Rhino.Runtime.Code.Serialization.Json
{
  internal interface IJsonStreamWriter
  {
    void Write(JsonElement element);
  }
}
