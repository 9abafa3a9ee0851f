using System;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Preview;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a URI destination to publish to.
    /// </summary>
    public class ProjectPublishTargetUri : ProjectPublishTarget
    {
        /// <summary>
        /// Gets the destination to publish to.
        /// </summary>
#pragma warning disable
        public Uri Destination { get; protected set; }
#pragma warning restore

        /// <summary>
        /// Initializes a new instance of <see cref="ProjectPublishTargetUri"/>for deserialization.
        /// </summary>
        [DataConstructor]
#pragma warning disable
        protected ProjectPublishTargetUri() { }
#pragma warning restore

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectPublishTargetUri"/> class with a specified title and <see cref="Uri"/> destination.
        /// </summary>
        public ProjectPublishTargetUri(string title, Uri destination) : base(title)
        {
            // Only this constructor rejects null. The data constructor leaves Destination null
            // until Read runs.
            if (destination == null) throw new ArgumentNullException(nameof(destination));
            Destination = destination;
        }

        /// <inheritdoc/>
        public override void Read(IReader reader)
        {
            base.Read(reader);

            Title = reader.ReadString("title");
            // The destination is normalized by ToDirectoryUri on read only. Write stores the value
            // exactly as held.
            Destination = reader.ReadUri("destination").ToDirectoryUri();
        }

        /// <inheritdoc/>
        public override void Write(IWriter writer)
        {
            base.Write(writer);

            writer.WriteUri("destination", Destination);
        }
    }
}
