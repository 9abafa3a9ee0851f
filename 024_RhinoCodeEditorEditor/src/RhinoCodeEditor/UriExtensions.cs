using System;

namespace RhinoCodeEditor;

public static class UriExtensions
{
  /// <summary>
  /// Equality that takes null: two nulls are equal, a null and a uri are not.
  /// </summary>
  public static bool TryEquals(this Uri uri, Uri other) => uri is null ? other is null : other is not null && uri == other;
}
