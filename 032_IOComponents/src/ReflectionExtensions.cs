using System;
using System.Reflection;

using Grasshopper.Kernel.Types;

namespace IOComponents
{
  /// <summary>
  /// Reads the values of named properties, as the filter and sort components do with their keys.
  /// </summary>
  static class ReflectionExtensions
  {
    const BindingFlags PublicInstance = BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase;

    /// <summary>
    /// Reads the property (or field) named <paramref name="propertyName"/> of
    /// <paramref name="target"/>; a dotted name reads a path of them, and a step written
    /// <c>Name["key"]</c> reads the item of that key (as the key parameter writes user text keys). With
    /// <paramref name="scriptValue"/>, a value that is goo is given as its script value. False when
    /// the name is empty or a step of it is not defined.
    /// </summary>
    public static bool TryGetPropertyValue(string propertyName, object target, out object value, bool scriptValue)
    {
      value = null;
      if (string.IsNullOrWhiteSpace(propertyName) || target is null) return false;

      object current = target;
      foreach (var name in System.Text.RegularExpressions.Regex.Split(propertyName, @"\.(?![^\[]*\])"))
      {
        if (current is null) return false;
        if (!TryGetMember(current, name.Trim(), out current))
          return false;
      }

      value = scriptValue && current is IGH_Goo goo ? goo.ScriptVariable() : current;
      return true;
    }

    /// <inheritdoc cref="TryGetPropertyValue(string, object, out object, bool)"/>
    public static bool TryGetPropertyValue(this object target, string propertyName, out object value) =>
      TryGetPropertyValue(propertyName, target, out value, false);

    static bool TryGetMember(object target, string name, out object value)
    {
      value = null;
      var indexed = System.Text.RegularExpressions.Regex.Match(name, @"^(\w+)\s*\[\s*""?(.*?)""?\s*\]$");
      if (indexed.Success)
      {
        if (!TryGetMember(target, indexed.Groups[1].Value, out var items) || items is null) return false;
        var item = items.GetType().GetProperty("Item", new[] { typeof(string) });
        if (item is null) return false;
        value = item.GetValue(items, new object[] { indexed.Groups[2].Value });
        return true;
      }
      var type = target.GetType();

      var property = type.GetProperty(name, PublicInstance);
      if (property is object && property.CanRead && property.GetIndexParameters().Length == 0)
      {
        value = property.GetValue(target);
        return true;
      }

      var field = type.GetField(name, PublicInstance);
      if (field is object)
      {
        value = field.GetValue(target);
        return true;
      }

      return false;
    }
  }
}
