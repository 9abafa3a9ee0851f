using System;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Holds only the layout options and combines them by the same set-like operators as
    /// WorkspaceOptions.
    /// </summary>
    internal sealed class EmbeddedOptions : IEquatable<EmbeddedOptions>, ISerializable
    {
        /// <summary>
        /// Any editor layout for the workspace document and windows.
        /// </summary>
        public LayoutOptions EditorLayout { get; set; } = LayoutOptions.Empty;

        /// <summary>
        /// Whether this instance has any specified editor layout.
        /// </summary>
        public bool HasEditorLayout => EditorLayout != LayoutOptions.Empty;

        /// <summary>
        /// Gets a value indicating whether the specified object is not equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a different to the current object; otherwise, false.</returns>
        public static bool operator !=(EmbeddedOptions left, EmbeddedOptions right) => !(left == right);

        /// <summary>
        /// Gets a value indicating whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public static bool operator ==(EmbeddedOptions left, EmbeddedOptions right)
        {
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        /// <summary>
        /// Gets an intersection with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static EmbeddedOptions operator &(EmbeddedOptions left, EmbeddedOptions right)
        {
            // When one side is null the other is returned unchanged, not a copy.
            if (left is null || right is null)
                return left ?? right;

            // The layout intersection is delegated to the LayoutOptions & operator.
            return new EmbeddedOptions
            {
                EditorLayout = left.EditorLayout & right.EditorLayout
            };
        }

        /// <summary>
        /// Gets a union with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static EmbeddedOptions operator |(EmbeddedOptions left, EmbeddedOptions right)
        {
            if (left is null || right is null)
                return left ?? right;

            // The layout union is delegated to the LayoutOptions | operator.
            return new EmbeddedOptions
            {
                EditorLayout = left.EditorLayout | right.EditorLayout
            };
        }

        /// <summary>
        /// Gets an exclusion intersection with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static EmbeddedOptions operator ^(EmbeddedOptions left, EmbeddedOptions right)
        {
            if (left is null || right is null)
                return left ?? right;

            // The exclusion is delegated to the LayoutOptions ^ operator.
            return new EmbeddedOptions
            {
                EditorLayout = left.EditorLayout ^ right.EditorLayout
            };
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">
        /// Another object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public bool Equals(EmbeddedOptions other)
        {
            // Equality rests on the hash code, which depends only on EditorLayout.
            return other is not null && GetHashCode() == other.GetHashCode();
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>True if the specified object is a equal to the current object; otherwise, false.</returns>
        public override bool Equals(object obj) => Equals(obj as EmbeddedOptions);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>A hash code for the the current object.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                var hash = 17;
                hash = hash * 23 + EditorLayout.GetHashCode();
                return hash;
            }
        }

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public void Read(IReader reader)
        {
            // The layout is replaced only when the key is present; otherwise it stays
            // LayoutOptions.Empty.
            if (reader.TryRead("editorLayout", out LayoutOptions editorLayout))
                EditorLayout = editorLayout;

        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public void Write(IWriter writer)
        {
            // An empty layout is not written, so it reads back as the default.
            if (HasEditorLayout)
                writer.Write("editorLayout", EditorLayout);
        }
    }
}
