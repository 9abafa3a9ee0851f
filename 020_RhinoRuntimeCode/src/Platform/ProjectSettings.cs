using System;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents settings associated to a project instance.
    /// </summary>
    public class ProjectSettings
        : ISerializable
    {
        private ProjectBuildTarget _buildTarget;
        private ProjectPublishTarget _publishTarget;

        /// <summary>
        /// Default build path
        /// </summary>
        public static Uri DefaultBuildPath { get; } = new Uri("build/", UriKind.Relative);

        /// <summary>
        /// Represents the build path associated to this project.
        /// </summary>
        public Uri BuildPath
        {
            get
            {
                return _buildPath;
            }
            set
            {
                // A null value restores the default build path.
                if (value == null)
                {
                    _buildPath = DefaultBuildPath;
                    return;
                }

                _buildPath = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the build target associated to this project.
        /// </summary>
        public ProjectBuildTarget BuildTarget
        {
            get
            {
                return _buildTarget;
            }
            set
            {
                _buildTarget = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the publish target associated to this project.
        /// </summary>
        public ProjectPublishTarget PublishTarget
        {
            get
            {
                return _publishTarget;
            }
            set
            {
                _publishTarget = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Raised when any property changed
        /// </summary>
        public event ProjectSettingsEventHandler Changed;

        private Uri _buildPath = DefaultBuildPath;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectSettings"/> class.
        /// </summary>
        [DataConstructor]
        public ProjectSettings()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectSettings"/> class with the specified build and publish targets.
        /// </summary>
        /// <param name="buildTarget">The build target for copying.</param>
        /// <param name="publishTarget">The publish target for copying.</param>
        public ProjectSettings(
            ProjectBuildTarget buildTarget,
            ProjectPublishTarget publishTarget)
        {
            _buildTarget = buildTarget;
            _publishTarget = publishTarget;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectSettings"/> class with the specified settings.
        /// </summary>
        /// <param name="settings">The <see cref="ProjectSettings"/> instance to copy.</param>
        public ProjectSettings(
            ProjectSettings settings)
        {
            // Values are copied through the setters; this raises Changed on the new instance,
            // which has no handlers yet.
            BuildPath = settings.BuildPath;
            BuildTarget = settings.BuildTarget;
            PublishTarget = settings.PublishTarget;
        }

        /// <summary>
        /// Gets the build path associated to this project.
        /// </summary>
        /// <param name="storage">The settings file isolated storage.</param>
        /// <returns>The absolute build path associated to this project.</returns>
        public Uri GetBuildPathAt(IStorage storage)
        {
            // A relative build path is resolved against the storage location. With no storage or
            // no storage URI, the relative path is returned unchanged.
            if (!BuildPath.IsAbsoluteUri)
            {
                var uri = storage?.Uri;
                if (uri != null)
                {
                    return new Uri(uri, BuildPath);
                }
            }

            return BuildPath;
        }

        private void OnPropertyChanged()
        {
            Changed?.Invoke(this);
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectSettings"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public virtual void Read(IReader reader)
        {
            if (reader.TryReadString("buildPath", out string buildPath))
            {
                // If the text cannot be parsed into a URI, the current build path is kept.
                var uri = buildPath.ToUri(UriKind.RelativeOrAbsolute);
                if(uri != null)
                {
                    BuildPath = uri;
                }
            }

            // Targets missing from the stored data leave the current values untouched.
            if (reader.TryRead<ProjectBuildTarget>("buildTarget", out var target))
            {
                BuildTarget = target;
            }

            if (reader.TryRead<ProjectPublishTarget>("publishTarget", out var publish))
            {
                PublishTarget = publish;
            }
        }

        /// <summary>
        /// Writes properties from the <see cref="ProjectSettings"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public virtual void Write(IWriter writer)
        {
            if (BuildPath != null)
            {
                writer.WriteUri("buildPath", BuildPath);
            }

            // A null target produces no key, so it reads back as absent.
            if (BuildTarget != null)
            {
                writer.Write("buildTarget", BuildTarget);
            }

            if (PublishTarget != null)
            {
                writer.Write("publishTarget", PublishTarget);
            }
        }
    }
}
