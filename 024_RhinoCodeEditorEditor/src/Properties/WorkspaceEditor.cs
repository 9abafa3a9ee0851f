using System;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Represents the model for tracked modification information on the code editor.
    /// </summary>
    class WorkspaceEditor : IEquatable<WorkspaceEditor>, ISerializable
    {
        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">Another object to compare with the current object.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public bool Equals(WorkspaceEditor other)
        {
            // A null argument is never equal, so the operator-free Equals(object) path stays false
            // for foreign types too.
            if (other is null)
                return false;

            // Identity is the editor ID alone; two records with different time stamps for the same
            // editor compare equal and hash alike, so a set keeps only one per editor.
            return Id == other.Id;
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
        public override bool Equals(object obj) => Equals(obj as WorkspaceEditor);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>
        /// A hash code for the the current object.
        /// </returns>
        public override int GetHashCode() => Id.GetHashCode();

        /// <summary>
        /// Gets the unique ID of the code editor.
        /// </summary>
        public Guid Id { get; set; } = Guid.Empty;

        /// <summary>
        /// Gets the last time modification of the code editor.
        /// </summary>
        public DateTime TimeStamp { get; set; } = DateTime.UtcNow;

        /// <summary>
        /// Initialised a new instance of the <see cref="WorkspaceEditor"/> class.
        /// </summary>
        [DataConstructor]
        public WorkspaceEditor() { }

        /// <summary>
        /// Initialised a new instance of the <see cref="WorkspaceEditor"/> class.
        /// </summary>
        /// <param name="editorId">The unique ID of the code editor.</param>
        public WorkspaceEditor(Guid editorId) => Id = editorId;

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public void Read(IReader reader)
        {
            // A missing ID leaves Id as Guid.Empty, matching Write, which omits the key for an
            // empty ID.
            if (reader.TryReadGuid("id", out var guid))
                Id = guid;

            // The time stamp is read unconditionally, unlike the ID, because Write always emits
            // it.
            TimeStamp = reader.ReadDateTime("timestamp");
        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public void Write(IWriter writer)
        {
            // Guid.Empty is treated as "no ID" and not stored, so it round-trips back to the
            // default.
            if (Id != Guid.Empty)
                writer.WriteGuid("id", Id);

            writer.WriteDateTime("timestamp", TimeStamp);
        }
    }
}
