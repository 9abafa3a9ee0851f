using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Preview;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents the project's publish settings for a specified type of publish target.
    /// </summary>
    public class ProjectSettings<TPublishTarget> : ProjectSettings where TPublishTarget : ProjectPublishTarget, new()
    {
        /// <summary>
        /// Initializes new project settings for deserialization.
        /// </summary>
        [DataConstructor]
        protected ProjectSettings() { }

        /// <inheritdoc/>
        public override void Read(IReader reader)
        {
            base.Read(reader);

            // The publish target is optional. When the key is absent, the current PublishTarget
            // stays unchanged.
            if (reader.TryRead("publishTarget", out TPublishTarget publishTarget))
            {
                PublishTarget = publishTarget;
            }
        }
    }
}
