using System;
using System.IO;

using Microsoft.CodeAnalysis;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents a reference to a position in code at a uri.
    /// <para>Use this class if referencing code where it might not be available at the time the object is created, 
    /// otherwise create a <see cref="CodeReferenceV{TSource}"/> object if you have a strongly typed code object.</para>
    /// </summary>
    public class CodeReference : IEquatable<CodeReference>, ISerializable
    {
        /// <summary>
        /// Gets an empty referenced at the <see cref="RhinoCode.Base"/> directory, with line number 0, and column number 0.
        /// </summary>
        public static CodeReference Empty { get; } = new CodeReference(RhinoCode.Base, 0, 0);

        /// <summary>
        /// Uri of the code reference.
        /// </summary>
        public Uri Uri { get; protected set; } = StorageExtensions.EmptyUri;

        /// <summary>
        /// Position of the code reference.
        /// </summary>
        public TextPosition Position { get; protected set; } = TextPosition.Start;

        /// <summary>
        /// Used by deserialisation. Uri and Position keep their defaults until Read assigns them.
        /// </summary>
        [DataConstructor]
        protected CodeReference() { }

        protected CodeReference(Uri uri)
        {
            if (uri is null)
                throw new ArgumentNullException(nameof(uri));

            Uri = uri;
        }

        public CodeReference(Uri uri, int lineNo) : this(uri)
        {
            Position = new TextPosition(lineNo);
        }

        public CodeReference(Uri uri, int lineNo, int columnNo) : this(uri)
        {
            Position = new TextPosition(lineNo, columnNo);
        }

        public CodeReference(Uri uri, TextPosition position) : this(uri)
        {
            if (position is null)
                throw new ArgumentNullException(nameof(position));

            Position = position;
        }

        /// <summary>
        /// Blank or whitespace input throws ArgumentNullException. Input is split at the first ':'
        /// that leaves a uri before it and a position after it; otherwise the whole input is read as
        /// a uri. An unparsable uri leaves the defaults in place without throwing.
        /// </summary>
        public CodeReference(string repr)
        {
            if (string.IsNullOrWhiteSpace(repr))
                throw new ArgumentNullException(nameof(repr));
            
            for (int i = repr.IndexOf(SEPARATOR); i >= 0; i = repr.IndexOf(SEPARATOR, i + 1))
            {
                if (TextPosition.TryParse(repr.Substring(i + 1), out TextPosition? position))
                {
                    Uri? head = repr.Substring(0, i).ToUri();
                    if (head is not null)
                    {
                        Uri = head;
                        Position = position;
                        return;
                    }
                }
            }

            // An unparsable position is ignored and Position stays at TextPosition.Start.
            Uri? uri = repr.ToUri();
            if (uri is not null)
            {
                Uri = uri;
            }
        }

        public CodeReference(Diagnostic diagnostic)
        {
            if (diagnostic is null) throw new ArgumentNullException(nameof(diagnostic));
            FileLinePositionSpan span = diagnostic.Location.GetMappedLineSpan();
            // When the diagnostic path is not recognised as a uri, a file uri is built by
            // prefixing the raw path.
            Uri = span.Path.ToUri() ?? new Uri(Uri.UriSchemeFile + ":///" + span.Path);
            Position = new TextPosition(span);
        }

        private const char SEPARATOR = ':';

        /// <summary>
        /// Creates a code object based on the Uri. This method is ignorant of the actual representation of organization of code storage.
        /// </summary>
        /// <remarks>
        /// The result depends on the Uri format and the result of calling <see cref="StorageSites.CreateStorage(Uri)"/> and <see cref="RhinoCode.CreateCode(IStorage)"/>.
        /// </remarks>
        /// <returns>The <see cref="Code"/> object created.</returns>
        public Code CreateCode() => RhinoCode.CreateCode(RhinoCode.StorageSites.CreateStorage(Uri));

        /// <summary>
        /// Attempts to creates a code object based on the Uri. This method is ignorant of the actual representation of organization of code storage.
        /// </summary>
        /// <remarks>
        /// The result depends on the Uri format and the result of calling <see cref="StorageSites.TryCreateStorage(Uri, out IStorage?)"/> and <see cref="RhinoCode.TryCreateCode(IStorage, out Code?)"/>.
        /// </remarks>
        /// <returns>True if the code object was created; otherwise false.</returns>
        public bool TryCreateCode(out Code? code)
        {
            // Always null on failure, including when storage was created but code was not.
            code = null;

            if (RhinoCode.StorageSites.TryCreateStorage(Uri, out IStorage? storage))
            {
                if (RhinoCode.TryCreateCode(storage, out code))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Check if the uri is the same as the <see cref="Uri"/> of the code reference object.
        /// </summary>
        public bool References(Uri uri) => uri is not null && Uri is not null && Uri.Equals(uri);

        /// <summary>
        /// Check if the execution frame is referenced by this code reference.
        /// </summary>
        public bool References(ExecFrame frame) => References(frame.Reference.Uri);

        /// <summary>
        /// Check if the position is the same, checking the <see cref="TextPosition.LineNumber"/> of the <see cref="Position"/> of the code reference.
        /// </summary>
        public bool References(TextPosition position) => position is not null && Position.LineNumber == position.LineNumber;

        /// <summary>
        /// Check if the line number is the same, checking the <see cref="TextPosition.LineNumber"/> of the <see cref="Position"/> of the code reference.
        /// </summary>
        public bool References(int lineNo) => Position.LineNumber == lineNo;

        public static bool operator !=(CodeReference left, CodeReference right) => !(left == right);

        public static bool operator ==(CodeReference left, CodeReference right)
        {
            if (left is null) return right is null;
            else return left.Equals(right);
        }

        public bool Equals(CodeReference other)
        {
            if (other is null) return false;
            // Both Uri and Position must match, so two references into the same file at different
            // positions are unequal.
            return Uri == other.Uri && Position.Equals(other.Position);
        }

        public override bool Equals(object? obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            return Equals(obj as CodeReference);
        }

        public override int GetHashCode()
        {
            // The hash uses only Uri, which is consistent with Equals because equal references
            // share a Uri. All positions in one file therefore share a hash bucket.
            return Uri.GetHashCode();
        }

        public override string ToString()
        {
            // Uses the same separator that the string constructor splits on.
            return $"{Uri}{SEPARATOR}{Position}";
        }

        /// <summary>
        /// Fields missing from the reader keep their current values, which matches Write omitting
        /// default values.
        /// </summary>
        public virtual void Read(IReader reader)
        {
            if (reader.TryReadUri("uri", out Uri? uri))
            {
                Uri = uri!;
            }

            if (reader.TryRead("position", out TextPosition position))
            {
                Position = position;
            }
        }

        public virtual void Write(IWriter writer)
        {
            // The empty uris and the start position are not written. Reading such data back leaves
            // the instance defaults in place.
            if (Uri != StorageExtensions.EmptyUri && Uri != StorageExtensions.EmptyFileUri)
            {
                writer.WriteUri("uri", Uri);
            }

            if (Position != TextPosition.Start)
            {
                writer.Write("position", Position);
            }
        }
    }
}
