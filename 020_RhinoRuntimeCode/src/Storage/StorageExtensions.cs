using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Provides additional functions for working with storage locations and stored files.
    /// </summary>
    public static class StorageExtensions
    {
        #region Exists
        
        /// <summary>
        /// Checks if a normalized path exists in the local on-disk file system.
        /// </summary>
        /// <param name="path">
        /// The normalized path to check.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path exists; otherwise <c>false</c>.
        /// </returns>
        public static bool Exists(this string path)
        {
            // A path that names either a file or a directory counts. File.Exists and
            // Directory.Exists return false instead of throwing for null, empty or malformed
            // paths, so such input yields false.
            return File.Exists(path) || Directory.Exists(path);
        }

        /// <summary>
        /// Checks if a <see cref="Uri"/> exists in the local on-disk file system.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the <see cref="Uri"/> exists; otherwise <c>false</c>.
        /// </returns>
        /// <remarks>
        /// This method requires the specified <see cref="Uri"/> to be a local file URI.
        /// </remarks>
        public static bool Exists(this Uri uri)
        {
            // ToNormPath throws for a null uri. An absolute non-file URI is checked as its
            // unescaped URI text, looked up as if it were a local path.
            return Exists(uri.ToNormPath());
        }

        #endregion

        #region IsValid

        /// <summary>
        /// Checks if a <see cref="Uri"/> is valid.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if <paramref name="uri"/> is not <c>null</c>
        /// and is different from <see cref="Storage.StorageExtensions.EmptyUri"/> and 
        /// from <see cref="Storage.StorageExtensions.EmptyFileUri"/>.
        /// </returns>
        public static bool IsValidUri(this Uri uri)
        {
            return uri != null && uri != EmptyUri && uri != EmptyFileUri;
        }

        /// <summary>
        /// Checks if a <see cref="Uri"/> is a root URI which only has one segment, not counting the trailing slash.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the given <see cref="Uri"/> is not relative and only has one segment; otherwise returns <c>false</c>.
        /// </returns>
        /// <remarks>
        /// This method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static bool IsRootUri(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            return uri.IsAbsoluteUri && uri.Segments.Length <= 1;
        }

        /// <summary>
        /// Checks if a <see cref="Uri"/> is a collection URI, which should contain a trailing slash.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the given <see cref="Uri"/> ends with a slash; otherwise returns <c>false</c>.
        /// </returns>
        /// <remarks>
        /// This method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static bool IsCollectionUri(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            // Relative URIs work too: "path/to/" is a collection and "path/to" is not.
            var value = uri.ToString();
            return value.EndsWith(UriSeparator, StringComparison.Ordinal);
        }

        /// <summary>
        /// Checks whether the last write time of the file or directory at the specified <paramref name="path"/>
        /// is equal to the <paramref name="current"/> time.
        /// </summary>
        /// <param name="path">
        /// The path of the file or directory to check.
        /// </param>
        /// <param name="current">
        /// The current time to compare with the last write time.
        /// </param>
        /// <param name="timestamp">
        /// The last write time of the file or directory.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the last write time of the file or directory is equal to the <paramref name="current"/> time;
        /// otherwise returns <c>false</c>.
        /// </returns>
        /// <remarks>
        /// This method can be used to check whether a file or directory has been modified since a previous query or assignment.
        /// </remarks>
        public static bool IsLastWriteTimeCurrent(this string path, DateTime current, out DateTime timestamp)
        {
            // When nothing exists at path, timestamp stays default(DateTime) and the result is
            // false.
            timestamp = default;
            // The directory test comes first because a FileInfo built on a directory path reports
            // Exists as false.
            var info = Directory.Exists(path)
                ? (FileSystemInfo) new DirectoryInfo(path)
                : new FileInfo(path);
            if (!info.Exists)
                return false;

            // Comparison is done in UTC so time-zone and daylight saving changes do not affect the
            // result.
            timestamp = info.LastWriteTimeUtc;
            // An Unspecified current is taken as already UTC, because ToUniversalTime would treat
            // it as local; Local values are converted. The match is exact to the tick, so a time
            // rounded to whole seconds differs from a write time that has sub-second ticks.
            var currentUtc = current.Kind == DateTimeKind.Unspecified ? DateTime.SpecifyKind(current, DateTimeKind.Utc) : current.ToUniversalTime();
            if (currentUtc == timestamp)
                return true;
            return false;
        }

        #endregion

        #region Uri Manipulation

        /// <summary>
        /// Converts a path to an absolute URI.
        /// </summary>
        /// <param name="str">
        /// The path to convert to an absolute URI.
        /// </param>
        /// <param name="scheme">
        /// The scheme of the URI, defaults to <c>null</c>.
        /// When specified, the created URI must match the scheme.
        /// </param>
        /// <returns>
        /// Returns the created URI; otherwise <c>null</c> if the path is empty or if it is not a valid URI.
        /// </returns>
        /// <remarks>
        /// This method converts paths to be relative to the file system root directory.
        /// </remarks>
        public static Uri ToUri(this string str, string scheme = null)
        {
            // Input that is not absolute gives null here, e.g. "docs/a.txt".
            return ToUri(str, UriKind.Absolute, scheme);
        }

        /// <summary>
        /// Converts a path to an absolute URI.
        /// </summary>
        /// <param name="str">
        /// The path to convert to an absolute URI.
        /// </param>
        /// <param name="kind">
        /// The kind of the URI.
        /// </param>
        /// <param name="scheme">
        /// The scheme of the URI, defaults to <c>null</c>.
        /// When specified, the created URI must match the scheme.
        /// </param>
        /// <returns>
        /// Returns the created URI; otherwise <c>null</c> if the path is empty or if it is not a valid URI.
        /// </returns>
        /// <remarks>
        /// This method converts paths to be relative to the file system root directory.
        /// </remarks>
        public static Uri ToUri(this string str, UriKind kind, string scheme = null)
        {
            // Null, empty or whitespace input returns null before reaching ToNormPath, which
            // throws on null.
            if (string.IsNullOrWhiteSpace(str))
                return null;

            var path = str.ToNormPath();
            // Every separator becomes '/', so on Windows "C:\a\b" becomes "C:/a/b", which Uri
            // parses as an implicit file path.
            path = path.Replace(Path.DirectorySeparatorChar, '/');
            if (path.StartsWith("/"))
                path = FileUriPrefix + path;

            if (Uri.TryCreate(path, kind, out var uri))
            {
                // Uri.Scheme is lower case and this comparison is ordinal, so the scheme argument
                // has to be lower case, e.g. "file", to match.
                if (!string.IsNullOrEmpty(scheme) && uri.Scheme != scheme)
                {
                    return null;
                }
                return uri;
            }

            return null;
        }

        /// <summary>
        /// Converts a URI into a collection URI which should contain a trailing slash.
        /// </summary>
        /// <param name="uri">
        /// The URI to convert.
        /// </param>
        /// <returns>
        /// Returns the converted URI.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static Uri ToCollectionUri(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));

            // An empty relative URI is returned as is; appending '/' would turn it into "/", a
            // rooted reference.
            var value = uri.ToString();
            if (value.Length == 0 || value.EndsWith(UriSeparator, StringComparison.Ordinal))
                return uri;

            // RelativeOrAbsolute keeps relative input relative, e.g. "path/to" becomes "path/to/".
            return new Uri(value + UriSeparator, UriKind.RelativeOrAbsolute);
        }

        /// <summary>
        /// Converts a URI into an absolute URI if it is relative.
        /// </summary>
        /// <param name="uri">
        /// The URI to convert.
        /// </param>
        /// <param name="baseUri">
        /// The base URI to use to convert <paramref name="uri"/> into an absolute URI or <c>null</c>.
        /// </param>
        /// <returns>
        /// Returns the converted URI.
        /// </returns>
        public static Uri ToAbsoluteUri(this Uri uri, Uri baseUri)
        {
            if (uri.IsAbsoluteUri)
                return uri;
            return new Uri(baseUri, uri);
        }

        /// <summary>
        /// Converts a path string to be normalized for the current operating system.
        /// </summary>
        /// <param name="path">
        /// The path to convert.
        /// </param>
        /// <returns>
        /// Returns the converted path.
        /// </returns>
        public static string ToNormPath(this string path)
        {
            if (path == null)
                throw new ArgumentNullException(nameof(path));
            
            // Only carriage returns and line feeds are trimmed, at both ends; spaces and tabs are
            // kept.
            path = path.Trim(new[]{'\r', '\n'});

            // On other systems the path comes back with its separators untouched, including any
            // '\'.
            if (RhinoCode.TargetOS != TargetOS.Windows)
                return path;

            // On Windows every '/' becomes '\', e.g. "C:/a/b/" gives "C:\a\b\".
            return path.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
        }

        /// <summary>
        /// Converts a <see cref="Uri"/> to be normalized for the current operating system.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to convert.
        /// </param>
        /// <returns>
        /// Returns the converted <see cref="string"/> path.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static string ToNormPath(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            
            // Unescaping comes first, so "%20" in the URI becomes a space in the returned path.
            var path = Uri.UnescapeDataString(uri.ToString());

            // handle UNC path server
            if (uri.IsAbsoluteUri)
            {
                // Non-file absolute URIs return their unescaped text, scheme included, with no
                // separator changes.
                if (!uri.IsFile)
                    return path;
                if (!string.IsNullOrEmpty(uri.Host))
                    return (UriSeparator + UriSeparator + path.Substring(FileUriPrefix.Length)).ToNormPath();

                // handle absolute path not to drop last slash
                if (path.StartsWith(FileUriDrivePrefix, StringComparison.Ordinal))
                {
                    var rest = path.Substring(FileUriDrivePrefix.Length);
                    return (RhinoCode.TargetOS == TargetOS.Windows
                        ? rest                 // file:///D/file.txt
                        : UriSeparator + rest) // file:///folder/file.txt
                        .ToNormPath();
                }
            }

            // Relative URIs and remaining file forms are normalized as plain strings.
            return path.ToNormPath();
        }

        /// <summary>
        /// Converts a <see cref="string"/> path to be normalized for the current operating system and ends with a trailing slash.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to convert.
        /// </param>
        /// <returns>
        /// Returns the converted <see cref="string"/> path.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="path"/> is <c>null</c>.
        /// </remarks>
        public static string ToNormDirectoryPath(this string path)
        {
            if (path == null)
                throw new ArgumentNullException(nameof(path));

            // The empty string gets no separator and stays empty.
            if (path.Length > 0)
            {
                char chr = path[path.Length - 1];
                // Either separator counts as already terminated. Otherwise '/' is appended and
                // ToNormPath converts it on Windows, so "C:\a" gives "C:\a\".
                if (chr != Path.AltDirectorySeparatorChar && chr != Path.DirectorySeparatorChar)
                    return (path + Path.AltDirectorySeparatorChar).ToNormPath();
            }

            return path.ToNormPath();
        }

        /// <summary>
        /// Converts a <see cref="string"/> path to be normalized for the current operating system without trailing slashes.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to convert.
        /// </param>
        /// <returns>
        /// Returns the converted <see cref="string"/> path.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="path"/> is <c>null</c>.
        /// </remarks>
        public static string ToNormFilePath(this string path)
        {
            if (path == null)
                throw new ArgumentNullException(nameof(path));

            // Only one trailing separator is removed, so "a//" gives "a/". A root such as "C:\"
            // gives "C:", and "/" gives "".
            if (path.Length > 0)
            {
                char chr = path[path.Length - 1];
                if (Path.AltDirectorySeparatorChar == chr || Path.DirectorySeparatorChar == chr)
                    return path.Substring(0, path.Length - 1).ToNormPath();
            }

            return path.ToNormPath();
        }

        /// <summary>
        /// Make a <see cref="string"/> path relative to another path.
        /// </summary>
        /// <param name="path">
        /// The path which to make relative.
        /// </param>
        /// <param name="relativeTo">
        /// The path to make relative to.
        /// </param>
        /// <returns>
        /// Returns the relative path.
        /// </returns>
        /// <remarks>
        /// Both paths must be normalized for the current operating system.
        /// If you need to normalize path use the <see cref="Storage.StorageExtensions.ToNormPath(String)"/> method.
        /// </remarks>
        public static string ToNormRelativePath(this string path, string relativeTo)
        {
            // relativeTo is validated before path, so when both are invalid the relativeTo
            // exception is the one thrown.
            if (relativeTo == null)
                throw new ArgumentNullException(nameof(relativeTo));
            if (path == null)
                throw new ArgumentNullException(nameof(path));
            if (relativeTo.Length == 0)
                throw new ArgumentException(@"Path is empty", nameof(relativeTo));
            if (path.Length == 0)
                throw new ArgumentException(@"Path is empty", nameof(path));

            // GetFullPath resolves relative inputs against the process current directory. The
            // trailing separator on relativeTo matters: MakeRelativeUri treats a base without one
            // as a file, so "C:\a\b" relative to "C:\a" would give "a\b" instead of "b".
            relativeTo = Path.GetFullPath(relativeTo).ToNormDirectoryPath();
            path = Path.GetFullPath(path);

            Uri relativeToUri = new Uri(relativeTo);
            Uri pathUri = new Uri(path);

            // MakeRelativeUri escapes characters such as spaces. ToNormPath(Uri) unescapes them
            // and on Windows turns '/' into '\', e.g. "..\x y\z.txt".
            return relativeToUri.MakeRelativeUri(pathUri).ToNormPath();
        }

        /// <summary>
        /// Trims a single <see cref="Path.DirectorySeparatorChar"/> or <see cref="Path.AltDirectorySeparatorChar"/>
        /// starting character.
        /// </summary>
        /// <exception cref="ArgumentNullException"></exception>
        public static string TrimStartingPathSeparator(this string path)
        {
            if (path == null)
                throw new ArgumentNullException(nameof(path));

            // Only the first character is checked, so "//server" gives "/server".
            if (path.Length > 0)
            {
                char chr = path[0];
                if (Path.AltDirectorySeparatorChar == chr || Path.DirectorySeparatorChar == chr)
                    return path.Substring(1);
            }
            return path;
        }

        /// <summary>
        /// Trims any <see cref="Path.DirectorySeparatorChar"/> or <see cref="Path.AltDirectorySeparatorChar"/>
        /// trailing characters.
        /// </summary>
        public static string TrimEndingPathSeparator(this string path)
        {
            // Unlike ToNormFilePath, this removes every trailing separator and applies no OS
            // normalization, e.g. "a//" gives "a". A null path throws NullReferenceException
            // because TrimEnd is called on it.
            return path.TrimEnd(new[]{ Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar });
        }
        #endregion

        #region File Operations

        /// <summary>
        /// Expands the given <see cref="Uri"/> as a path.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to expand.
        /// </param>
        /// <returns>
        /// Returns the expanded path.
        /// </returns>
        public static string ExpandPath(this Uri uri)
        {
            // ToNormPath(Uri) unescapes the URI, and throws for null, before any expansion.
            return ExpandPath(uri.ToNormPath());
        }

        /// <summary>
        /// Expands the given path.
        /// </summary>
        /// <param name="path">
        /// The path to expand.
        /// </param>
        /// <returns>
        /// Returns the expanded path.
        /// </returns>
        /// <remarks>
        /// This method will expand the following tokens:
        /// - The environment variables ${var}, $var and%var% for the given environment variable var.
        /// - The tilde ~ home folder token, which is substituted by the current user's profile path at the beginning of the path.
        /// The path will also normalized with <see cref="Storage.StorageExtensions.ToNormPath(String)"/> method.
        /// </remarks>
        public static string ExpandPath(this string path)
        {
            // Null or empty input is returned unchanged, without normalization.
            if (string.IsNullOrEmpty(path))
                return path;

            // expand home
            if (path[0] == '~')
            {
                // Only "~" alone or followed by a separator is expanded; "~user" and a '~' later
                // in the path are left as written.
                if (path.Length == 1 || path[1] == Path.DirectorySeparatorChar || path[1] == Path.AltDirectorySeparatorChar)
                {
                    var profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                    // Substring(2) drops "~" and its separator, so "~/docs" becomes the profile
                    // path combined with "docs", and "~/" yields the profile itself.
                    path = path.Length > 1 ? Path.Combine(profile, path.Substring(2)) : profile;
                }
            }

            // NOTE: .NET 4 Environment.ExpandEnvironmentVariables is broken
            // when the '/' char is using in a path.
            // need to roll our own for now

            MatchEvaluator evaluator = m =>
            {
                // An undefined variable leaves the whole token as written, e.g. "$NOPE" or
                // "${NOPE}". The braced form lets letters follow a name directly: "${A}b" reads A,
                // while "$Ab" reads Ab.
                var value = Environment.GetEnvironmentVariable(m.Groups["name"].Value);
                return value ?? m.Value;
            };

            // ${var}
            // $var
            path = Regex.Replace(path, @"\$(?:\{(?<name>[a-zA-Z_]+[a-zA-Z0-9_]*)\}|(?<name>[a-zA-Z_]+[a-zA-Z0-9_]*))",
                evaluator, RegexOptions.CultureInvariant); // %name%

            // %name% tokens are expanded after the $ forms, so a %...% inside a value substituted
            // above is expanded too; unknown %name% tokens stay as written. Home expansion runs
            // before both, so a '~' produced by a variable is not expanded.
            return Environment.ExpandEnvironmentVariables(path).ToNormPath();
        }
        #endregion

        #region URI Operations

        /// <summary>
        /// The default Uri separator in the form of a UTF-8 encoded <see cref="string"/> equal to "/".
        /// </summary>
        public static string UriSeparator { get; } = "/";

        /// <summary>
        /// The default Uri separator in the form of a UTF-8 encoded <see cref="char"/> equal to '/'.
        /// </summary>
        public static char UriSeparatorChar { get; } = '/';

        /// <summary>
        /// A file scheme prefix in the form of a <see cref="string"/> equal to "file:".
        /// </summary>
        /// <remarks>
        /// This is different from the <see cref="System.Uri"/> class which returns a scheme with trailing "://" instead of only ":".
        /// </remarks>
        public static string FileSchemePrefix { get; } = Uri.UriSchemeFile + System.Uri.SchemeDelimiter.Substring(0, 1);

        /// <summary>
        /// The prefix of a file scheme uri in the form of a <see cref="string"/> equal to "file://".
        /// </summary>
        public static string FileUriPrefix { get; } = Uri.UriSchemeFile + Uri.SchemeDelimiter;

        /// <summary>
        /// The prefix of a drive file scheme uri in the form of a <see cref="string"/> equal to "file:///".
        /// </summary>
        public static string FileUriDrivePrefix { get; } = FileUriPrefix + UriSeparator;

        /// <summary>
        /// An empty <see cref="Uri"/> normalized for the running operating system.
        /// Has value of "file:///" in Windows and "file://" in Unix.
        /// </summary>
        public static Uri EmptyFileUri { get; } = new Uri(FileUriDrivePrefix);

        /// <summary>
        /// An empty relative <see cref="Uri"/> instance, which is equal to the empty <see cref="string"/> "".
        /// </summary>
        /// <seealso cref="System.String.Empty" />
        public static Uri EmptyUri { get; } = new Uri(string.Empty, UriKind.Relative);

        /// <summary>
        /// Gets the length of the <see cref="Uri"/> in number of characters.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> which length is measured.
        /// </param>
        /// <returns>
        /// Returns the length of the <see cref="Uri"/> in number of characters.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static int GetLength(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            // The count is taken on ToString's display form, which can differ from the text the
            // Uri was created from.
            return uri.ToString().Length;
        }
        
        /// <summary>
        /// Gets the parent URI of a given URI, or <see cref="Storage.StorageExtensions.EmptyUri"/> if it is already the top-most parent.
        /// Note that with web URLs, the parent URI would not include the web URL pre-fixes.
        /// </summary>
        /// <param name="uri">
        /// The URI to get parent UI from.
        /// </param>
        /// <returns>
        /// Returns the parent URI if the URI has a parent, otherwise returns <see cref="Storage.StorageExtensions.EmptyUri"/>.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        /// <example>
        /// The following examples illustrate the usage of this method.
        /// <list type="table">
        /// <listheader><term>Uri</term><description>Returns</description></listheader>
        /// <item><term>path/to/file.name</term><description>path/to/</description></item>
        /// <item><term>path/to/</term><description>path/</description></item>
        /// <item><term>path/</term><description><see cref="Storage.StorageExtensions.EmptyUri"/></description></item>
        /// <item><term>http://url/path/to/</term><description>path/</description></item>
        /// </list>
        /// </example>
        public static Uri GetParentUri(this Uri uri)
        {
            // Unescaping first means the returned parent holds unescaped characters.
            string path = Uri.UnescapeDataString(uri?.ToString() ?? string.Empty);
            string prefix = string.Empty;
            // handle absolute path URIs
            if (uri != null && uri.IsAbsoluteUri && path.Contains(Uri.SchemeDelimiter))
            {
                var authority = uri.GetLeftPart(UriPartial.Authority) + UriSeparator;
                if (path.StartsWith(authority, StringComparison.Ordinal))
                {
                    // split path into web authority prefix (e.g. http://host/) and the rest
                    prefix = authority;
                    path = path.Substring(prefix.Length);
                }
            }

            // One trailing '/' is dropped first so a collection's own name is removed: "path/to/"
            // becomes "path/to" and yields "path/".
            if (path.Length > 0 && path.EndsWith(UriSeparator))
                path = path.Substring(0, path.Length - 1);
            var pos = path.LastIndexOf(UriSeparator);
            if (pos > -1)
            {
                var relative = path.Substring(0, pos + 1);
                return new Uri(prefix + relative, UriKind.RelativeOrAbsolute);
            }
            return new Uri(prefix, UriKind.RelativeOrAbsolute);
        }

        /// <summary>
        /// Gets the top most <see cref="Uri"/> starting from <see cref="Storage.StorageExtensions.EmptyUri"/>.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get top-most location from.
        /// </param>
        /// <returns>
        /// Returns the top most relative <see cref="Uri"/> to this one starting from <see cref="Storage.StorageExtensions.EmptyUri"/>.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// This method will return <see cref="Storage.StorageExtensions.EmptyUri"/> if <paramref name="uri"/> is not relative to <see cref="Storage.StorageExtensions.EmptyUri"/>.
        /// This is equivalent of calling <see cref="Storage.StorageExtensions.GetTopMostUri(Uri, Uri)"/>
        /// passing <see cref="Storage.StorageExtensions.EmptyUri"/> as the <paramref name="from"/> parameter.
        /// </remarks>
        public static Uri GetTopMostUri(this Uri uri)
        {
            return GetTopMostUri(uri, EmptyUri);
        }

        /// <summary>
        /// Gets the top most <see cref="Uri"/> from the <paramref name="from"/> relative <see cref="Uri"/>.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get top-most location from.
        /// </param>
        /// <param name="from">
        /// The base relative <see cref="Uri"/> from which to get the top most <see cref="Uri"/>.
        /// </param>
        /// <returns>
        /// Returns the top most relative <see cref="Uri"/> to this one starting from <paramref name="from"/> which may be <see cref="Storage.StorageExtensions.EmptyUri"/>
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>,
        /// or if <paramref name="from"/> is <c>null</c>.
        /// </remarks>
        public static Uri GetTopMostUri(this Uri uri, Uri from)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            if (from == null)
                throw new ArgumentNullException(nameof(from));
            var start = Uri.UnescapeDataString(from.ToString());
            // from is treated as a folder, so "lib" and "lib/" behave the same.
            if (!string.IsNullOrEmpty(start) && !start.EndsWith(UriSeparator))
                start += UriSeparator;
            var path = Uri.UnescapeDataString(uri.ToString());
            // A uri equal to from, or not under it, gives EmptyUri.
            if (path.Equals(start) || !path.StartsWith(start))
                return EmptyUri;
            var prefix = start;
            var rest = path.Substring(start.Length);
            var findNext = false;

            // special case for empty 'from' assumed to be uri root (e.g. http://host),
            // we want to consider 'http://host' as the top (not 'http')
            if (prefix.Length == 0)
            {
                var pos = rest.IndexOf(Uri.SchemeDelimiter, StringComparison.Ordinal);
                if (pos > -1)
                {
                    var sep = rest.IndexOf(UriSeparatorChar, pos + Uri.SchemeDelimiter.Length);
                    prefix = sep > -1 ? rest.Substring(0, sep + 1) : rest;
                    rest = rest.Substring(prefix.Length);
                    findNext = true;
                }
            }

            // A leading '/' in the remainder is kept rather than ending the segment, so "/a/b"
            // gives "/a/".
            var searchStart = rest.StartsWith(UriSeparator, StringComparison.Ordinal) ? 1 : 0;
            var next = rest.IndexOf(UriSeparatorChar, searchStart);
            if (next > -1)
                return new Uri(prefix + rest.Substring(0, next + 1), UriKind.RelativeOrAbsolute);
            if (findNext)
                return new Uri(prefix + rest, UriKind.RelativeOrAbsolute);
            // Otherwise the remainder is a single name directly under from, and from itself is
            // returned: from "lib/" and uri "lib/x.py" give "lib/".
            return from;
        }

        /// <summary>
        /// Gets the relative <see cref="Uri"/> to a given <see cref="Uri"/>.
        /// </summary>
        /// <param name="baseUri">
        /// The base location to get relative <see cref="Uri"/> from.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get the relative one to.
        /// </param>
        /// <returns>
        /// Returns the relative <see cref="Uri"/>.
        /// </returns>
        /// <remarks>
        /// If the <paramref name="uri"/> is not absolute the method will simply return it.
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="baseUri"/> is <c>null</c>,
        /// or if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static Uri GetRelativeUri(this Uri baseUri, Uri uri)
        {
            if (baseUri == null)
                throw new ArgumentNullException(nameof(baseUri));
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            // If either side is relative there is no common root, so uri is returned unchanged.
            if (!baseUri.IsAbsoluteUri || !uri.IsAbsoluteUri)
                return uri;
            return new Uri(Uri.UnescapeDataString(baseUri.MakeRelativeUri(uri).ToString()), UriKind.Relative);
        }

        /// <summary>
        /// Checks if the given <see cref="Uri"/> is absolute using the given <see cref="IStorage"/> as
        /// base, and returns the new full <see cref="Uri"/>, without checking it for validity.
        /// </summary>
        /// <param name="storage">
        /// The <see cref="IStorage"/> used to check if the provided <see cref="Uri"/> is absolute or not.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check if it is absolute.
        /// </param>
        /// <returns>
        /// Returns the absolute version of <paramref name="uri"/>.
        /// </returns>
        /// <remarks>
        /// The method will check if the specified <paramref name="uri"/> is absolute or not.
        /// If it is not absolute it will attempt to get the parent <see cref="Uri"/> of the provided <see cref="IStorage"/>
        /// instance and construct a new absolute <see cref="Uri"/>.
        /// The method will return <paramref name="uri"/> unchanged if at least one the following is true:
        /// <list type="bullet">
        /// <item>
        /// <description>The provided <paramref name="storage"/> is <c>null</c>.</description>
        /// </item>
        /// <item>
        /// <description>The provided <paramref name="uri"/> is not valid according to <see cref="Storage.StorageExtensions.IsValidUri(Uri)"/></description>
        /// </item>
        /// <item>
        /// <description>The provided <paramref name="uri"/> is already absolute.</description>
        /// </item>
        /// </list>
        /// </remarks>
        public static Uri TryGetAbsolute(this IStorage storage, Uri uri)
        {
            // ReSharper disable once InvertIf
            if (uri.IsValidUri() && !uri.IsAbsoluteUri)
            {
                var parentUri = storage?.Uri.GetParentUri();
                if (parentUri != null)
                    return new Uri(parentUri, uri);
            }
            return uri;
        }

        /// <summary>
        /// Gets the name of the <see cref="Uri"/> without the file path.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get the name from.
        /// </param>
        /// <returns>
        /// Returns the file name for the given <see cref="Uri"/> unescaped.
        /// </returns>
        public static string GetName(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            // Segments throws for relative URIs, so these are first resolved against
            // RhinoCode.Base.
            if (!uri.IsAbsoluteUri)
                uri = new Uri(RhinoCode.Base, uri.ToString());
            var segments = uri.Segments;
            return Uri.UnescapeDataString(segments[segments.Length - 1]);
        }

        /// <summary>
        /// Gets the extension of the <see cref="Uri"/>, including the '.' character (e.g. ".txt", ".cs", etc).
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get the extension from.
        /// </param>
        /// <returns>
        /// Returns the extension of the <see cref="Uri"/>, or empty string if there's no extension.
        /// </returns>
        public static string GetExtension(this Uri uri)
        {
            // ToNormFilePath removes a trailing separator, so a folder "x.d/" still gives ".d".
            // Only the last dot counts: "a.tar.gz" gives ".gz", and ".bashrc" gives ".bashrc".
            var name = GetName(uri).ToNormFilePath();
            var index = name.LastIndexOf('.');
            return index > -1 ? name.Substring(index) : string.Empty;
        }

        /// <summary>
        /// Gets the name of the <see cref="Uri"/> without the file path and extension.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get the name from.
        /// </param>
        /// <returns>
        /// Returns the file name for the given <see cref="Uri"/> unescaped.
        /// </returns>
        public static string GetNameWithoutExtension(this Uri uri)
        {
            var name = GetName(uri);
            // Here the trailing '/' is not removed first. "a.tar.gz" gives "a.tar", ".bashrc"
            // gives "", and a name with no dot is returned whole.
            var index = name.LastIndexOf('.');
            return index > -1 ? name.Substring(0, index) : name;
        }

        /// <summary>
        /// Gets the name of the <see cref="Uri"/> without the file path and '/' character.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> to get the name from.
        /// </param>
        /// <returns>
        /// Returns the file name without separator for the given <see cref="Uri"/> unescaped.
        /// </returns>
        /// <remarks>
        /// The returned <see cref="string"/> does not contain '/' character.
        /// </remarks>
        public static string GetNameWithoutSeparator(this Uri uri)
        {
            // Every '/' is removed; within a single segment that is the trailing one of a
            // collection, so "a/" gives "a".
            return GetName(uri).Replace(UriSeparator, "");
        }
        #endregion

        #region Directory Operations

        /// <summary>
        /// Ensures that a directory at <paramref name="path"/> exists and creates it if it does not exist.
        /// </summary>
        /// <param name="path">
        /// The path of the directory to use.
        /// </param>
        /// <returns>
        /// Returns the path of the existing directory.
        /// </returns>
        /// <remarks>
        /// The provided path must be normalized using <see cref="ToNormPath(Uri)"/> or <see cref="ToNormPath(String)"/> methods before use.
        /// </remarks>
        public static string EnsureDirectory(this string path)
        {
            // CreateDirectory also creates missing parents and does nothing when the directory
            // exists; it throws IOException if a file occupies the path.
            Directory.CreateDirectory(path);
            return path;
        }

        /// <summary>
        /// Ensures that a file at <paramref name="path"/> exists and creates it and it directory if it does not exist.
        /// </summary>
        /// <param name="path">
        /// The path of the file to use.
        /// </param>
        /// <returns>
        /// Returns the path of the file.
        /// </returns>
        /// <remarks>
        /// The provided path must be normalized using <see cref="ToNormPath(Uri)"/> or <see cref="ToNormPath(String)"/> methods before use.
        /// </remarks>
        public static string EnsureFile(this string path)
        {
            if (path == null)
                throw new ArgumentNullException(nameof(path));
            // GetDirectoryName returns null for a root and "" for a bare file name. Neither needs
            // a folder, and a bare name is created in the current directory.
            var dirname = Path.GetDirectoryName(path);
            if (dirname != null && dirname.Length > 0)
                EnsureDirectory(dirname);
            if (!File.Exists(path))
                File.Create(path).Close();
            return path;
        }

        /// <summary>
        /// Attempts to get a <see cref="FileSystemInfo"/> instance from the specified <see cref="Uri"/>.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> for which to get a <see cref="FileSystemInfo"/>.
        /// </param>
        /// <param name="info">
        /// The found <see cref="FileSystemInfo"/> or <c>null</c> if not found.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the specified <paramref name="uri"/> represents an existing file or directory,
        /// otherwise returns <c>false</c>.
        /// </returns>
        public static bool TryGetFileInfo(this Uri uri, out FileSystemInfo info)
        {
            info = null;
            if (uri == null)
                return false;
            // Any exception from normalizing or probing, such as a malformed path, yields false
            // with info left null.
            try
            {
                var path = uri.ToNormPath();
                // Directories are checked first, as in IsLastWriteTimeCurrent.
                if (Directory.Exists(path))
                {
                    info = new DirectoryInfo(path);
                    return true;
                }
                else if (File.Exists(path))
                {
                    info = new FileInfo(path);
                    return true;
                }
                return false;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Attempts to check if a file or directory at the specified <see cref="Uri"/> is hidden.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> of the file at which to check if it is hidden.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if an existing file or directory can be found and is marked as hidden,
        /// or <c>false</c> if not found, or if it is not hidden.
        /// </returns>
        public static bool TryCheckHidden(this Uri uri)
        {
            if (TryGetFileInfo(uri, out var info))
            {
                try
                {
                    // If reading the attributes throws, the entry is reported as not hidden.
                    return info.Attributes.HasFlag(FileAttributes.Hidden);
                }
                catch
                {
                }
            }
            return false;
        }

        /// <summary>
        /// Gets the <see cref="IStorage"/> instance from the specified <see cref="Uri"/>.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> reference for which to get the <see cref="IStorage"/> for.
        /// </param>
        /// <returns>
        /// Returns the instance of <see cref="IStorage"/> for the provided <paramref name="uri"/>.
        /// </returns>
        /// <remarks>
        /// The method will throw an <see cref="Exception"/> if it cannot find the specified <paramref name="uri"/> storage location.
        /// The returned <see cref="IStorage"/> is not committed, and will be committed when saved.
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static IStorage GetStorage(this Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));

            // A null result from the site registry becomes a StorageException, so callers never
            // receive null.
            var storage = RhinoCode.StorageSites.CreateStorage(uri);
            if (storage != null)
                return storage;

            throw new StorageException($"Failed to create storage for {uri}");
        }

        /// <summary>
        /// Attempts to gets the <see cref="IStorage"/> instance from the specified <see cref="Uri"/>
        /// without throwing any exception in case the call fails.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> reference for which to get the <see cref="IStorage"/> for.
        /// </param>
        /// <param name="storage">
        /// The instance of <see cref="IStorage"/> for the provided <paramref name="uri"/> or
        /// <c>null</c> in case the method fails to get it.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the <see cref="IStorage"/> is resolved, otherwise <c>false</c>.
        /// </returns>
        /// <remarks>
        /// The returned <see cref="IStorage"/> is not committed, and will be committed when saved.
        /// </remarks>
        public static bool TryGetStorage(this Uri uri, out IStorage storage)
        {
            try
            {
                // Every exception, including ArgumentNullException for a null uri, becomes false
                // with storage set to null.
                storage = uri.GetStorage();
                return true;
            }
            catch
            {
                storage = null;
            }
            return false;
        }

        /// <summary>
        /// Deletes all the files directly inside a given directory that are older
        /// than a certain <see cref="TimeSpan"/>.
        /// </summary>
        /// <param name="path">
        /// The path of the directory to be purged of files.
        /// </param>
        /// <param name="olderThan">
        /// Files in the directory that are older than this <see cref="TimeSpan"/> will be deleted.
        /// </param>
        public static void PurgeFiles(this string path, TimeSpan olderThan)
        {
            if (!Directory.Exists(path))
                return;

            // The cutoff is fixed once, so every file is judged against the same moment, and a
            // file written exactly at the cutoff is deleted. TimeSpan.Zero removes every file
            // written up to now; a negative span moves the cutoff into the future.
            var cutoff = DateTime.UtcNow - olderThan;

            // Only files directly in the folder are listed; subfolders and their contents are
            // untouched.
            var files = Directory.GetFiles(path);
            foreach (var file in files)
            {
                // A failure on one file is logged, and the loop goes on with the rest.
                try
                {
                    var writeTime = File.GetLastWriteTimeUtc(file);
                    if (writeTime <= cutoff)
                        File.Delete(file);
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error purging {file} | {e}");
                }
            }
        }

        /// <summary>
        /// Attempts to delete a file, specified by the <paramref name="path"/> parameter,
        /// but catches any <see cref="Exception"/> and logs it.
        /// </summary>
        /// <param name="path">
        /// The path of the file.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if deleting file is successful or if file is not found
        /// to be deleted. Otherwise returns <c>false</c>.
        /// </returns>
        public static bool TryDeleteFile(this string path)
        {
            // A missing path counts as success, and so does a directory path, because File.Exists
            // is false for it; nothing is deleted in either case.
            if (File.Exists(path))
            {
                try
                {
                    File.Delete(path);
                }
                catch (Exception ex)
                {
                    RhinoCode.Logger.Error($"Error deleting {path} | {ex}");
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Deletes a file or a directory specified by the <paramref name="path"/> parameter.
        /// </summary>
        /// <param name="path">
        /// The path of the file or directory.
        /// </param>
        /// <remarks>
        /// This method would not throw <see cref="DirectoryNotFoundException"/> or <see cref="FileNotFoundException"/>
        /// if the <paramref name="path"/> does not exist.
        /// </remarks>
        public static void Delete(this string path)
        {
            // NOTE: deleting '' directory ends up deleting wrong directory
            // without throwing any exception
            if (string.IsNullOrWhiteSpace(path))
                return;

            // A file is checked first; a path that is neither a file nor a directory is ignored.
            if (File.Exists(path))
            {
                File.Delete(path);
            }
            else if (Directory.Exists(path))
            {
                // GetFullPath resolves relative forms such as "." first, and GetDirectoryName then
                // returns null for roots such as "C:\" or "/".
                if (Path.GetDirectoryName(Path.GetFullPath(path)) == null) // root directory
                {
                    // NOTE: we don't want to delete root directory,
                    // because it would delete all the contents it has!
                    throw new StorageException("Can not delete root directory " + path);
                }
                // This deletes the whole tree; errors from File.Delete or Directory.Delete
                // propagate to the caller.
                Directory.Delete(path, true);
            }
            // else -- do NOT throw exception, because this operation is idempotent
            // aka - if there is nothing to delete we are good, but obviously
            // we can not delete an empty string path
        }

        /// <summary>
        /// Deletes files and directories that are contained in a directory specified by the <paramref name="path"/> parameter,
        /// and optionally with its descendants.
        /// </summary>
        /// <param name="path">
        /// The directory for which to delete the contents of.
        /// </param>
        /// <param name="recursive">
        /// <c>true</c> to delete all descendants, otherwise <c>false</c> to only delete the files in the immediate directory.
        /// </param>
        /// <remarks>
        /// This method would not throw <see cref="DirectoryNotFoundException"/> or <see cref="FileNotFoundException"/>
        /// if the <paramref name="path"/> does not exist.
        /// </remarks>
        public static void DeleteContents(this string path, bool recursive)
        {
            if (!Directory.Exists(path))
                return;
            var dirInfo = new DirectoryInfo(path);
            // With recursive false, an empty subfolder is removed but a non-empty one makes Delete
            // throw IOException. That ends the loop and leaves later entries in place.
            foreach (var fsInfo in dirInfo.EnumerateFileSystemInfos())
            {
                if (fsInfo is DirectoryInfo di)
                    di.Delete(recursive);
                else
                    fsInfo.Delete();
            }
        }

        /// <summary>
        /// Waits for a path to exist until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path whose existence to check on.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the path to exist.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path exists within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static bool WaitPathExists(this string path, TimeSpan timeout)
        {
            // The deadline is set before the first probe and checked after it, so a zero or
            // negative timeout still probes once. A timeout near TimeSpan.MaxValue makes the
            // addition throw ArgumentOutOfRangeException.
            var timeoutAt = DateTimeOffset.UtcNow + timeout;
            while (true)
            {
                if (path.Exists())
                    return true;

                if (DateTimeOffset.UtcNow >= timeoutAt)
                    return false;

                // This polls every 10 ms and blocks the calling thread for up to the whole
                // timeout.
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// Waits for a <see cref="Uri"/> path to exist until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> location to check for existence.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the path to exist.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path exists within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static bool WaitPathExists(this Uri uri, TimeSpan timeout)
        {
            return uri.ToNormPath().WaitPathExists(timeout);
        }
        
        /// <summary>
        /// Waits for a path to exist until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path whose existence to check on.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the path to exist.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the wait operation.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path exists within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static async Task<bool> WaitPathExistsAsync(this string path, TimeSpan timeout, CancellationToken cancel = default(CancellationToken))
        {
            var timeoutAt = DateTimeOffset.UtcNow + timeout;
            while (true)
            {
                // Cancellation is checked before each probe and also ends the delay, so it
                // surfaces as OperationCanceledException, not as false.
                cancel.ThrowIfCancellationRequested();

                if (path.Exists())
                    return true;

                if (DateTimeOffset.UtcNow >= timeoutAt)
                    return false;

                // Task.Delay frees the thread between the 10 ms probes.
                await Task.Delay(10, cancel);
            }
        }

        /// <summary>
        /// Waits for a <see cref="Uri"/> path to exist until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> location to check for existence.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the path to exist.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the wait operation.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path exists within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static Task<bool> WaitPathExistsAsync(this Uri uri, TimeSpan timeout, CancellationToken cancel = default(CancellationToken))
        {
            return uri.ToNormPath().WaitPathExistsAsync(timeout, cancel);
        }
        
        /// <summary>
        /// Waits for a path to remove until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to check if it is removed.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the deletion of the path.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path is removed within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static bool WaitPathNotExists(this string path, TimeSpan timeout)
        {
            var timeoutAt = DateTimeOffset.UtcNow + timeout;
            while (true)
            {
                // This is the same polling as WaitPathExists with the test inverted, so a path
                // that never existed returns true at once.
                if (!path.Exists())
                    return true;

                if (DateTimeOffset.UtcNow >= timeoutAt)
                    return false;

                Thread.Sleep(10);
            }
        }
        
        /// <summary>
        /// Waits for a path to remove until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> path to check if it is removed.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the deletion of the path.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path is removed within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static bool WaitPathNotExists(this Uri uri, TimeSpan timeout)
        {
            return uri.ToNormPath().WaitPathNotExists(timeout);
        }
        
        /// <summary>
        /// Waits for a path to remove until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to check if it is removed.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the deletion of the path.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the wait operation.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path is removed within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static async Task<bool> WaitPathNotExistsAsync(this string path, TimeSpan timeout, CancellationToken cancel = default(CancellationToken))
        {
            var timeoutAt = DateTimeOffset.UtcNow + timeout;
            while (true)
            {
                // As in WaitPathExistsAsync, cancellation raises OperationCanceledException rather
                // than returning false.
                cancel.ThrowIfCancellationRequested();

                if (!path.Exists())
                    return true;

                if (DateTimeOffset.UtcNow >= timeoutAt)
                    return false;

                await Task.Delay(10, cancel);
            }
        }
        
        /// <summary>
        /// Waits for a path to remove until a specified <paramref name="timeout"/> elapses.
        /// </summary>
        /// <param name="uri">
        /// The <see cref="Uri"/> path to check if it is removed.
        /// </param>
        /// <param name="timeout">
        /// A <see cref="TimeSpan"/> representing the time span to wait for the deletion of the path.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the wait operation.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the path is removed within the specified <paramref name="timeout"/>
        /// time; otherwise <c>false</c>.
        /// </returns>
        public static Task<bool> WaitPathNotExistsAsync(this Uri uri, TimeSpan timeout, CancellationToken cancel = default(CancellationToken))
        {
            return uri.ToNormPath().WaitPathNotExistsAsync(timeout, cancel);
        }
        #endregion

        #region IO Operations

        /// <summary>
        /// Writes the provided <paramref name="bytes"/> into a file specified by the <paramref name="path"/>,
        /// synchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path of the file where the <paramref name="bytes"/> are to be written to.
        /// </param>
        /// <param name="bytes">
        /// A <see cref="byte"/> array of data to be written to the file at the specified <paramref name="path"/>.
        /// </param>
        /// <remarks>
        /// This method will retry a few times, up to 5 attempts, on I/O or access errors, while waiting
        /// for roughly 200 milliseconds in between attempts.
        /// </remarks>
        public static void WriteFile(this string path, byte[] bytes)
        {
            // There are five attempts. The filter lets the fifth failure, and any other exception
            // at once, propagate to the caller. The worst case adds 4 × 200 = 800 ms of waiting.
            for (int i = 1; i <= 5; i++)
            {
                try
                {
                    // WriteAllBytes replaces any existing content.
                    File.WriteAllBytes(path, bytes);
                }
                catch (Exception ex) when (IsRetryableIOError(ex) && i < 5)
                {
                    Thread.Sleep(200);
                    continue;
                }
                // This is reached only after a successful write, and ends the loop.
                break;
            }
        }

        /// <summary>
        /// Writes the provided <paramref name="data"/> into a file specified by the <paramref name="path"/>,
        /// asynchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path of the file where the <paramref name="data"/> are to be written to.
        /// </param>
        /// <param name="data">
        /// A <see cref="byte"/> array of data to be written to the file at the specified <paramref name="path"/>.
        /// </param>
        /// <remarks>
        /// This method will retry a few times, up to 5 attempts, on I/O or access errors, while waiting
        /// for roughly 200 milliseconds in between attempts.
        /// </remarks>
        public static Task WriteFileAsync(this string path, byte[] data)
        {
            return WriteFileAsync(path, data, CancellationToken.None);
        }

        /// <summary>
        /// Writes the provided <paramref name="data"/> into a file specified by the <paramref name="path"/>,
        /// asynchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path of the file where the <paramref name="data"/> are to be written to.
        /// </param>
        /// <param name="data">
        /// A <see cref="byte"/> array of data to be written to the file at the specified <paramref name="path"/>.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the operation.
        /// </param>
        /// <remarks>
        /// This method will retry a few times, up to 5 attempts, on I/O or access errors, while waiting
        /// for roughly 200 milliseconds in between attempts.
        /// </remarks>
        public static async Task WriteFileAsync(this string path, byte[] data, CancellationToken cancel)
        {
            for (int i = 1; i <= 5; i++)
            {
                try
                {
                    // FileMode.Create truncates, so each retry starts from an empty file.
                    // FileShare.Read lets readers open the file but blocks other writers. The
                    // using declaration closes the stream at the end of the try block, before the
                    // catch waits and retries.
                    using var fs = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read, 4096, useAsync: true);
                    // cancel is passed to the write, the flush and the delay.
                    // OperationCanceledException is not an I/O error, so cancellation is not
                    // retried.
                    await fs.WriteAsync(data, 0, data.Length, cancel);
                    await fs.FlushAsync(cancel);
                    // break sits inside try so it runs only after the data is flushed.
                    break;
                }
                catch (Exception ex) when (IsRetryableIOError(ex) && i < 5)
                {
                    await Task.Delay(200, cancel);
                }
            }
        }

        /// <summary>
        /// Reads the contents of a file specified by the <paramref name="path"/> into a <see cref="byte"/> array,
        /// synchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to the file where the data are to be read from.
        /// </param>
        /// <returns>
        /// A <see cref="byte"/> array read from a file at the specified <paramref name="path"/>.
        /// </returns>
        /// <remarks>
        /// This method will retry a few times, up to 3 attempts, while waiting for roughly 500 milliseconds in between
        /// attempts on I/O or access errors.
        /// </remarks>
        public static byte[] ReadFile(this string path)
        {
            // Existence is checked once, before the loop. A missing file throws StorageException
            // without retries, while a file that vanishes between attempts raises
            // FileNotFoundException, an IOException, and is retried.
            if (!File.Exists(path))
                throw new StorageException("File does not exist at " + path);

            const int attempts = 3;

            // There are three attempts with two 500 ms waits; the third failure propagates through
            // the filter.
            for (int i = 1; i <= attempts; i++)
            {
                try
                {
                    return File.ReadAllBytes(path);
                }
                catch (Exception ex) when (IsRetryableIOError(ex) && i < attempts)
                {
                    Thread.Sleep(500); // wait a little
                    continue;
                }
            }

            throw new IOException($"Failed to read from {path} ({attempts} attempts)");
        }

        /// <summary>
        /// Reads the contents of a file specified by the <paramref name="path"/> into a <see cref="byte"/> array,
        /// asynchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to the file where the data are to be read from.
        /// </param>
        /// <returns>
        /// A <see cref="byte"/> array read from a file at the specified <paramref name="path"/>.
        /// </returns>
        /// <remarks>
        /// This method will retry a few times, up to 3 attempts, while waiting for roughly 500 milliseconds in between
        /// attempts on I/O or access errors.
        /// </remarks>
        public static Task<byte[]> ReadFileAsync(this string path)
        {
            return ReadFileAsync(path, CancellationToken.None);
        }

        /// <summary>
        /// Reads the contents of a file specified by the <paramref name="path"/> into a <see cref="byte"/> array,
        /// asynchronously, with some retry logic.
        /// </summary>
        /// <param name="path">
        /// The <see cref="string"/> path to the file where the data are to be read from.
        /// </param>
        /// <param name="cancel">
        /// A <see cref="CancellationToken"/> to abort the operation.
        /// </param>
        /// <returns>
        /// A <see cref="byte"/> array read from a file at the specified <paramref name="path"/>.
        /// </returns>
        /// <remarks>
        /// This method will retry a few times, up to 3 attempts, while waiting for roughly 500 milliseconds in between
        /// attempts on I/O or access errors.
        /// </remarks>
        public static async Task<byte[]> ReadFileAsync(this string path, CancellationToken cancel)
        {
            if (!File.Exists(path))
                throw new StorageException("File does not exist at " + path);

            const int attempts = 3;
            int bytesRead;

            for (int i = 1; i <= attempts; i++)
            {
                try
                {
                    // Opening with FileShare.Read fails while another handle has the file open for
                    // writing, and that IOException is retried.
                    using var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, useAsync: true);

                    // Byte arrays are indexed by int, so larger files are refused.
                    if (fs.Length > int.MaxValue)
                        throw new StorageException($"File is larger than {int.MaxValue} bytes at {path}");

                    // record offset while reading up to the length of file (can not read larger)
                    var result = new byte[fs.Length];
                    int offset = 0;
                    // ReadAsync can return fewer bytes than asked for; the loop continues until
                    // the array is full or a read returns 0 at end of stream.
                    while (offset < result.Length && (bytesRead = await fs.ReadAsync(result, offset, result.Length - offset, cancel)) > 0)
                        offset += bytesRead; // advance offset to read as much as possible

                    // A file that shrank after opening comes up short here, and the IOException is
                    // retryable, so another attempt is made. Bytes added after opening are not
                    // read, because the length was fixed at open.
                    if (offset < result.Length)
                        throw new IOException($"Failed to read {result.Length} bytes from {path}");
                    return result;
                }
                catch (Exception ex) when (IsRetryableIOError(ex) && i < attempts)
                {
                    await Task.Delay(500, cancel);
                }
            }
            throw new IOException($"Failed to read from {path} ({attempts} attempts)");
        }

        private static bool IsRetryableIOError(Exception ex)
        {
            // Derived types such as FileNotFoundException, DirectoryNotFoundException and
            // PathTooLongException count too; argument errors and cancellation do not. Sharing
            // violations on Windows arrive as IOException.
            return ex is IOException || ex is UnauthorizedAccessException;
        }

        #endregion
    }
}
