// Stand-in helper: the options of an export, as the host passes them to its file writers (one entry a public setting).
using System;
using System.Reflection;
using Rhino.Collections;

namespace Rhino.FileIO
{
  static class WriteOptionsDictionary
  {
    /// <summary>The object's public settings: enumerations as integers, other values as they are.</summary>
    internal static ArchivableDictionary From(object options)
    {
      var dictionary = new ArchivableDictionary();
      foreach (var property in options.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
      {
        if (!property.CanRead || property.GetIndexParameters().Length > 0) continue;
        var value = property.GetValue(options);
        if (value is Enum e) value = Convert.ToInt32(e);
        if (value is null || value is bool || value is int || value is double || value is string)
          dictionary.Set(property.Name, value);
      }
      return dictionary;
    }
  }
}
