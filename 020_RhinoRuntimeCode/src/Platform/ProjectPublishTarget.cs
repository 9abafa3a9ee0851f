using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project publish target
    /// </summary>
    public sealed class ProjectPublishTarget
        : ISerializable
    {
        /// <summary>
        /// Gets the title associated to this target
        /// </summary>
        public string Title
        {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPublishTarget"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectPublishTarget()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPublishTarget"/> class with the specified title.
        /// </summary>
        /// <param name="title">The target title.</param>
        public ProjectPublishTarget(string title)
        {
            // Blank titles are rejected here; Read accepts whatever string is stored.
            if(string.IsNullOrWhiteSpace(title))
            {
                throw new ArgumentException("title can not be null or empty");
            }

            Title = title;
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectPublishTarget"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public void Read(IReader reader)
        {
            // The title is read as stored, without the blank check the public constructor makes.
            Title = reader.ReadString("title");
        }

        /// <summary>
        /// Writes properties from the <see cref="ProjectPublishTarget"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public void Write(IWriter writer)
        {
            writer.WriteString("title", Title);
        }
    }
}
