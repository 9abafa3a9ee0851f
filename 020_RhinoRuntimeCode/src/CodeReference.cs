/*
 * Points at a place in a source unit by pairing a Uri with a TextPosition. It can be built from a
 * URI with a line and column, from its own "uri:position" string, or from a Roslyn diagnostic's
 * line span. Equality and hashing use both parts, and References checks each part on its own.
 * Serialization writes only the parts that differ from their defaults, and CreateCode turns the
 * Uri into runnable code through RhinoCode's storage sites.
 */
using System;
using Microsoft.CodeAnalysis;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Provides a reference pointer to a source code unit.
    /// </summary>
    public class CodeReference : IEquatable<CodeReference>, ISerializable
    {
        /// <summary>
        /// ToString writes this separator, and the string constructor splits on it.
        /// </summary>
        const char SEPARATOR = ':';

        /// <summary>
        /// Used by the serializer: Uri stays null and Position stays Start until Read fills them.
        /// </summary>
        [DataConstructor]
        protected CodeReference() { }
        /// <summary>
        /// Every public URI overload chains here, so none of them can produce a null Uri.
        /// </summary>
        private CodeReference(Uri uri)
        {
            if (uri is null)
                throw new ArgumentNullException(nameof(uri));

            Uri = uri;
        }
        public CodeReference(Uri uri, int lineNo) : this(uri)
            => Position = new TextPosition(lineNo);
        public CodeReference(Uri uri, int lineNo, int columnNo) : this(uri)
            => Position = new TextPosition(lineNo, columnNo);
        public CodeReference(Uri uri, TextPosition position) : this(uri)
        {
            if (position is null)
                throw new ArgumentNullException(nameof(position));

            Position = position;
        }

        /// <summary>
        /// Parses the ToString form. An unparseable URI leaves Uri null and Position at Start
        /// rather than throwing, and an unparseable position keeps Start.
        /// </summary>
        public CodeReference(string repr)
        {
            if (string.IsNullOrWhiteSpace(repr))
                throw new ArgumentNullException(nameof(repr));

            // The position follows the first ':' whose remainder parses as one, so a URI holding
            // its own ':' (a scheme such as "file:") stays whole.
            var parts = new[] { repr };
            for (int i = repr.IndexOf(SEPARATOR); i >= 0; i = repr.IndexOf(SEPARATOR, i + 1))
            {
                if (TextPosition.TryParse(repr.Substring(i + 1), out _))
                {
                    parts = new[] { repr.Substring(0, i), repr.Substring(i + 1) };
                    break;
                }
            }
            // If no ':' is followed by a parseable position, the whole string is read as the URI
            // and Position stays Start.
            if (parts.Length == 1 || parts.Length == 2)
            {
                var uri = parts[0].ToUri();
                if (uri is not null)
                {
                    Uri = uri;
                    if (parts.Length == 2 && TextPosition.TryParse(parts[1], out var position))
                        Position = position;
                }
            }
        }
        public CodeReference(Diagnostic diagnostic)
        {
            if (diagnostic is null)
                throw new ArgumentNullException(nameof(diagnostic));

            // Uri comes from the span's file path and Position from its line and column data.
            var lineSpan = diagnostic.Location.GetLineSpan();
            Uri = lineSpan.Path.ToUri();
            Position = new TextPosition(lineSpan);
        }

        public Uri Uri { get; private set; }
        /// <summary>
        /// Defaults to Start, which Write treats as the value it does not need to store.
        /// </summary>
        public TextPosition Position { get; private set; } = TextPosition.Start;

        public Code CreateCode() =>
            RhinoCode.CreateCode(RhinoCode.StorageSites.CreateStorage(Uri));

        /// <summary>
        /// Runs the same two steps as CreateCode: resolve storage, then create code. It returns
        /// false if either step fails, and code stays null when no storage is found.
        /// </summary>
        public bool TryCreateCode(out Code code)
        {
            code = null;
            if (RhinoCode.StorageSites.TryCreateStorage(Uri, out var storage) && RhinoCode.TryCreateCode(storage, out code))
                return true;

            return false;
        }

        public bool References(Uri uri)
        {
            if (uri is null || Uri is null)
                return false;

            return Uri.Equals(uri);
        }

        public bool References(TextPosition position)
        {
            if (position is null)
                return false;

            return Position.LineNumber == position.LineNumber;
        }

        public static bool operator !=(CodeReference left, CodeReference right) => !(left == right);
        /// <summary>
        /// A null left side is handled here, and a null right side is handled by Equals returning
        /// false.
        /// </summary>
        public static bool operator ==(CodeReference left, CodeReference right)
        {
            if (left is null)
            {
                if (right is null)
                    return true;

                return false;
            }

            return left.Equals(right);
        }

        public bool Equals(CodeReference other)
        {
            if (other is null)
                return false;

            // Two references with null URIs are equal when their positions match.
            if (Uri is null)
                return other.Uri is null && Position.Equals(other.Position);

            return Uri == other.Uri && Position.Equals(other.Position);
        }
        public override bool Equals(object obj) => Equals(obj as CodeReference);
        /// <summary>
        /// Combines both parts with the 17/23 multipliers, unchecked so overflow wraps. References
        /// that are equal share both parts, so they hash alike.
        /// </summary>
        public override int GetHashCode() => unchecked((17 * 23 + (Uri?.GetHashCode() ?? 0)) * 23 + (Position?.GetHashCode() ?? 0));
        /// <summary>
        /// Produces the form that the string constructor parses back.
        /// </summary>
        public override string ToString() => $"{Uri}{SEPARATOR}{Position}";

        public static CodeReference Empty { get; } =
            new CodeReference(RhinoCode.Base, 0, 0);

        // IRuntimeSerializable
        public virtual void Read(IReader reader)
        {
            if (reader.TryReadUri("uri", out var uri))
                Uri = uri;

            if (reader.TryRead("position", out TextPosition position))
                Position = position;
        }
        public virtual void Write(IWriter writer)
        {
            // Null Uri and Start position are skipped, and Read restores them as defaults when the
            // keys are absent.
            if (Uri != null)
                writer.WriteUri("uri", Uri);

            if (Position != TextPosition.Start)
                writer.Write("position", Position);
        }
    }
}
