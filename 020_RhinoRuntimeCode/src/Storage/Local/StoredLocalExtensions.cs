/*
 * Helpers that apply library changes straight to the local file system: create a file, or move or
 * delete a file or folder, each resolving relative Uris against the library base and requiring a
 * file Uri. File operations then wait through WaitPathExists or WaitPathNotExists for the given
 * number of seconds, and that wait's result becomes the returned bool.
 */
using System;
using System.IO;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Storage.Local
{
  internal static class StoredLocalExtensions
  {
    public const int TIMEOUT_SECS = 3;

    // used for init file or add code which needs tp send changes to the storage itself
    public static bool Create(this IStoredLibrary storedLib, ICode code, int timeoutSeconds)
    {
      Uri uri = code.Uri;
      if (uri is null)
      {
        throw new LibraryException("code must have a valid uri");
      }
      
      return uri.IsAbsoluteUri
        ? Create(uri, code.Text, timeoutSeconds)
        : Create(new Uri(storedLib.Base, uri), code.Text, timeoutSeconds);
    }

    public static bool Create(this Uri uri, string text, int timeoutSeconds)
    {
      uri.EnsureFileUri();
      string path = uri.ToPath();
      // An existing file is never overwritten; the call returns false instead.
      if (!File.Exists(path))
      {
        string directory = Path.GetDirectoryName(path);

        if (!Directory.Exists(directory))
        {
          Directory.CreateDirectory(directory);
        }

        File.WriteAllText(path, text);
        return path.WaitPathExists(TimeSpan.FromSeconds(timeoutSeconds));
      }

      return false;
    }

    public static bool Move(this IStoredLibrary storedLib, Uri uri, Uri newUri, int timeoutSeconds)
    {
      if (uri is null)
      {
        throw new ArgumentNullException("uri");
      }

      if (newUri is null)
      {
        throw new ArgumentNullException("newUri");
      }

      uri = GetAbsoluteUri(storedLib, uri);
      newUri = GetAbsoluteUri(storedLib, newUri); 

      uri.EnsureFileUri();
      newUri.EnsureFileUri();

      string path = uri.ToPath();
      string newPath = newUri.ToPath();
      if (Directory.Exists(path))
      {
        // Folders return true right after the move without waiting, unlike files.
        Directory.Move(path, newPath);
        return true;
      }

      if (File.Exists(path))
      {
        File.Move(path, newPath);
        return newPath.WaitPathExists(TimeSpan.FromSeconds(timeoutSeconds));
      }

      return false;
    }

    public static bool Remove(this IStoredLibrary storedLib, Uri uri, int timeoutSeconds)
    {
      if (uri is null)
      {
        throw new ArgumentNullException("uri");
      }

      uri = GetAbsoluteUri(storedLib, uri);

      uri.EnsureFileUri();

      string path = uri.ToPath();
      if (Directory.Exists(path))
      {
        // Deletes the folder and everything in it, returning true without waiting.
        Directory.Delete(path, true);
        return true;
      }

      if (File.Exists(path))
      {
        File.Delete(path);
        return path.WaitPathNotExists(TimeSpan.FromSeconds(timeoutSeconds));
      }

      // A path that exists as neither folder nor file yields false.
      return false;
    }

    // ensure we have a file:// based Uri
    [SuppressMessage("Style", "IDE0022:使用表达式并编译", Justification = "<挂起>")]
    private static void EnsureFileUri(this Uri uri)
    {
      if (!uri.IsAbsoluteUri)
      {
        throw new ArgumentException("uri must be absolute uri");
      }

      if (uri.IsFile)
      {
        return;
      }

      throw new InvalidFileUriException(uri);
    }

    private static Uri GetAbsoluteUri(ILibrary library, Uri uri)
    {
      if (!uri.IsAbsoluteUri)
      {
        uri = new Uri(library.Base, uri);
      }

      return uri;
    }
  }
}
