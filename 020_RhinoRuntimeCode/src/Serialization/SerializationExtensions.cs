/*
 * Gives an enum value the name set by EnumValueNameAttribute on its field, or else its ToString
 * text.
 */
using System;
using System.Reflection;

namespace Rhino.Runtime.Code.Serialization
{
  public static class SerializationExtensions
  {
    public static string GetValueName<T>(this T value)
    where T : Enum
    {
      var name = value.ToString();
      var field = typeof(T).GetField(name);
      // Undefined or combined values have no such field.
      if (null != field)
      {
        var attr = field.GetCustomAttribute<EnumValueNameAttribute>();
        if (null != attr)
        {
          name = attr.Name;
        }
      }
      return name;
    }
  }
}
