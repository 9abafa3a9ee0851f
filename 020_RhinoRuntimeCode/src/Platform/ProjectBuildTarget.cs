using System;
using System.Text;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a build target for a project.
    /// </summary>
    public sealed class ProjectBuildTarget
        : IEquatable<ProjectBuildTarget>, ISerializable
    {
        /// <summary>
        /// These flags record whether the title and slug were given explicitly. Only explicit
        /// values are saved, and derived values are rebuilt from the other fields.
        /// </summary>
        private bool _overridesTitle;
        private bool _overridesSlug;

        /// <summary>
        /// Represents the title for this target
        /// </summary>
        public string Title
        {
            get;
            private set;
        } = string.Empty;

        /// <summary>
        /// Represents the application targeted by this build
        /// </summary>        
        public string AppName
        {
            get;
            private set;
        } = string.Empty;

        /// <summary>
        /// Represents the version targeted by this build
        /// </summary>
        public TargetVersion AppVersion
        {
            get;
            private set;
        } = TargetVersion.Any;

        /// <summary>
        /// Represents the operating system targeted by this build
        /// </summary>
        public TargetOS AppOS
        {
            get;
            private set;
        }

        /// <summary>
        /// Represents the architecture targeted by this build
        /// </summary>
        public TargetArchitecture AppArchitecture
        {
            get;
            private set;
        }

        /// <summary>
        /// Represents a slug that will be appended to this build at runtime
        /// </summary>
        public string Slug
        {
            get;
            private set;
        } = string.Empty;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectBuildTarget"/> class.
        /// </summary>
        [DataConstructor]
        private ProjectBuildTarget()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectBuildTarget"/> class.
        /// </summary>
        /// <param name="title">The target title.</param>
        /// <param name="app">The application name.</param>
        /// <param name="version">The application version.</param>
        /// <param name="os">The operating system.</param>
        /// <param name="architecture">The processor architecture.</param>
        /// <param name="slug">The application slug.</param>
        public ProjectBuildTarget(string title, string app, TargetVersion version, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any, string slug = null)
            : this(app, version, os, architecture, slug)
        {
            // The chained constructor has already built a derived title; this explicit title
            // replaces it and will be saved.
            _overridesTitle = true;
            Title = title;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectBuildTarget"/> class.
        /// </summary>
        /// <param name="app">The application name.</param>
        /// <param name="version">The application version.</param>
        /// <param name="os">The operating system.</param>
        /// <param name="architecture">The processor architecture.</param>
        /// <param name="slug">The slug name.</param>
        public ProjectBuildTarget(string app, TargetVersion version, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any, string slug = null)
        {
            AppName = app;
            AppVersion = version;
            AppOS = os;
            AppArchitecture = architecture;

            // The title takes the form "<app> (<version> - <os> <arch>)". The OS and architecture
            // parts are appended only when their value is above zero, and the " -" separator only
            // when at least one of them is.
            var builder = new StringBuilder();
            builder.Append(AppName);
            builder.Append($" ({AppVersion}");
            if (AppOS > 0 || AppArchitecture > 0)
            {
                builder.Append(" -");
                if (AppOS > 0)
                {
                    builder.Append($" {AppOS}");
                }

                if (AppArchitecture > 0)
                {
                    builder.Append($" {AppArchitecture}");
                }
            }

            builder.Append(")");

            Title = builder.ToString();
            // The slug defaults to the derived title. A non-empty slug argument overrides it and
            // marks it for saving.
            Slug = Title;

            if (!string.IsNullOrEmpty(slug))
            {
                _overridesSlug = true;
                Slug = slug;
            }
        }

        /// <summary>
        /// Determines if the specified build target is equal to this instance.
        /// </summary>
        /// <param name="other">The build target to be compared.</param>
        /// <returns>True if the specified build target is equal to this instance; otherwise, false.</returns>
        public bool Equals(ProjectBuildTarget other)
        {
            if (other == null)
            {
                return false;
            }

            // Equality rests only on the hash, which leaves out the title. Two targets that differ
            // only in title compare equal.
            return GetHashCode().Equals(other.GetHashCode());
        }

        /// <summary>
        /// Determines if the specified object is equal to this instance.
        /// </summary>
        /// <param name="obj">The object to be compared.</param>
        /// <returns>True if the specified object is equal to this instance; otherwise, false.</returns>
        public override bool Equals(object obj)
        {
            return Equals(obj as ProjectBuildTarget);
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>A hash code for this instance that is suitable for use in hashing algorithms and data structures such as a hash table.</returns>
        public override int GetHashCode()
        {
            var hash = 17;
            hash = hash * 23 + AppName.GetHashCode();
            hash = hash * 23 + AppVersion.GetHashCode();
            hash = hash * 23 + AppOS.GetHashCode();
            hash = hash * 23 + AppArchitecture.GetHashCode();
            hash = hash * 23 + Slug.GetHashCode();

            return hash;
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectBuildTarget"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public void Read(IReader reader)
        {
            // The application fields are read first and the derived title and slug are rebuilt from
            // them. Explicit values replace those when their own keys are present.
            AppName = reader.ReadString("appName");


            if (reader.TryRead<TargetVersion>("appVersion", out var version))
            {
                AppVersion = version;
            }


            if (reader.TryReadEnum<TargetOS>("appOS", out var os))
            {
                AppOS = os;
            }


            if (reader.TryReadEnum<TargetArchitecture>("appArch", out var arch))
            {
                AppArchitecture = arch;
            }


            var derived = new ProjectBuildTarget(AppName, AppVersion, AppOS, AppArchitecture);
            Title = derived.Title;
            Slug = derived.Slug;

            if (reader.TryReadString("title", out var title))
            {
                _overridesTitle = true;
                Title = title;
            }

            if (reader.TryReadString("slug", out var slug))
            {
                _overridesSlug = true;
                Slug = slug;
            }
        }

        /// <summary>
        /// Writes properties from the <see cref="ProjectBuildTarget"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public void Write(IWriter writer)
        {
            writer.WriteString("appName", AppName);

            // Values equal to Any are omitted, and Read then keeps its Any defaults.
            if (AppVersion != TargetVersion.Any)
            {
                writer.Write("appVersion", AppVersion);
            }

            if (AppOS != TargetOS.Any)
            {
                writer.WriteEnum("appOS", AppOS);
            }

            if (AppArchitecture != TargetArchitecture.Any)
            {
                writer.WriteEnum("appArch", AppArchitecture);
            }

            if (_overridesTitle)
            {
                writer.WriteString("title", Title);
            }

            if (_overridesSlug)
            {
                writer.WriteString("slug", Slug);
            }
        }
    }
}
