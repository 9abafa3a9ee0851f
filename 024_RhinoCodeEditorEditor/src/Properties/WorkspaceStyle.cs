using Rhino.Runtime.Code.Serialization;
using System;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Represents the model for styling properties on the code editor.
    /// </summary>
    class WorkspaceStyle : IEquatable<WorkspaceStyle>, ISerializable
    {
        /// <summary>
        /// Gets a static representation of an empty <see cref="WorkspaceStyle"/>.
        /// </summary>
        public static WorkspaceStyle Empty { get; } = new WorkspaceStyle();

        /// <summary>
        /// Gets or sets the window properties as saved to the Rhino user document file.
        /// </summary>
        public WorkspaceEditorWindow Window { get; set; } = WorkspaceEditorWindow.Empty;

        /// <summary>
        /// Gets a value indicating whether the specified object is not equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a different to the current object; otherwise, <c>false</c>.
        /// </returns>
        public static bool operator !=(WorkspaceStyle left, WorkspaceStyle right) => !(left == right);

        /// <summary>
        /// Gets a value indicating whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public static bool operator ==(WorkspaceStyle left, WorkspaceStyle right)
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
        public static WorkspaceStyle operator &(WorkspaceStyle left, WorkspaceStyle right)
        {
            // With both present the result is a fresh default style; neither side's window is
            // kept.
            if (left is null || right is null)
                return left ?? right;

            return new WorkspaceStyle();
        }

        /// <summary>
        /// Gets a union with another resource properties object.
        /// </summary>
        /// <param name="left">A resource properties object.</param>
        /// <param name="right">Another resource properties object.</param>
        /// <returns>A resource properties object.</returns>
        public static WorkspaceStyle operator |(WorkspaceStyle left, WorkspaceStyle right)
        {
            // As with intersection, the union of two present styles is a default style, dropping
            // both windows.
            if (left is null || right is null)
                return left ?? right;

            return new WorkspaceStyle();
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">Another resource properties object.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public bool Equals(WorkspaceStyle other)
        {
            // Equality rests on the hash code, which depends only on Window.
            return other is not null && GetHashCode() == other.GetHashCode();
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj) => Equals(obj as WorkspaceStyle);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>A hash code for the the current object.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                var hash = 17;
                // Window's hash combines location and size, so styles with the same bounds compare
                // equal.
                hash = hash * 23 + Window.GetHashCode();
                return hash;
            }
        }

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public void Read(IReader reader)
        {
            // The window is replaced only when the key is present; otherwise Empty stays.
            if (reader.TryRead("window", out WorkspaceEditorWindow window))
                Window = window;
        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public void Write(IWriter writer)
        {
            // An empty window is not written, so reading it back yields the Empty default.
            if (Window != WorkspaceEditorWindow.Empty)
                writer.Write("window", Window);
        }
    }
}
