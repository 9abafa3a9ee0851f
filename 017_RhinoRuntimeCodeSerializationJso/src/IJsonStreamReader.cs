/*
 * Declares an internal contract whose single method returns a System.Text.Json JsonElement from
 * the implementer.
 */
using System.Text.Json;

#nullable enable

namespace Rhino.Runtime.Code.Serialization.Json
{
  internal interface IJsonStreamReader
  {
    JsonElement GetElement();
  }
}
