/*
 * Helpers for libraries and their paths: one combined signature over several libraries,
 * containment tests of a Uri against a path, and conversion of a path to a form relative to, or
 * absolute against, a library's Base.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  public static class LibraryExtensions
  {
    public static string ComputeSignature(this IEnumerable<ILibrary> libraries)
    {
      var sb = new StringBuilder();
      // Order matters: the same libraries in another order give a different combined signature.
      foreach (var library in libraries)
      {
        sb.Append(library.Signature);
      }
      return StorageCharData.ComputeSignature(sb.ToString());
    }

    public static bool IsBaseOf(this ILibraryPath path, Uri uri)
    {
      // A root path contains every Uri without consulting its own Uri.
      if (path.IsRoot) return true;
      return path.Uri.IsBaseOf(uri);
    }

    public static bool IsParentOf(this ILibraryPath path, Uri uri)
    {
      // Only a direct child matches, while IsBaseOf also accepts deeper descendants.
      return uri.GetParentUri().Equals(path.Uri);
    }

    public static Uri ToRelative(this ILibraryPath path, ILibrary library)
    {
      return path.Uri.IsAbsoluteUri
        ? library.Base.GetRelativeUri(path.Uri) : path.Uri;
    }

    public static Uri ToAbsolute(this ILibraryPath path, ILibrary library)
    {
      return path.Uri.IsAbsoluteUri
        ? path.Uri
        : new Uri(library.Base, path.Uri);
    }
  }
}
