/*
 * Describes a package build target: a host spec (app, version, OS, architecture) plus a display
 * title and a slug, each generated from the host unless explicitly overridden. Equality uses host
 * and slug; hashing uses host alone. Serialization writes the host and only the overridden values,
 * so Read regenerates the defaults from the host and then applies any stored overrides. Read also
 * accepts an older flat layout keyed by "appName".
 */
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Text;

namespace Rhino.Runtime.Code.Projects
{

  /// <summary>
  /// Project Package Build. This is an immutable class. You need to derive from this class if you really want to add more properties.
  /// </summary>
  public class ProjectPackageBuild : IEquatable<ProjectPackageBuild>, ISerializable
  {
    /// <summary>
    /// Built through the protected constructor, so neither override flag is set.
    /// </summary>
    public static ProjectPackageBuild Any { get; } = new ProjectPackageBuild
    {
      Title = string.Empty,
      Host = HostSpec.Any,
      Slug = string.Empty,
    };

    public string Title { get; protected set; } = string.Empty;

    public HostSpec Host { get; protected set; } = HostSpec.Any;

    public string Slug { get; protected set; } = string.Empty;

    /// <summary>
    /// These flags record explicit title and slug values; Write emits only the flagged ones.
    /// </summary>
    protected bool m_overridesTitle;
    protected bool m_overridesSlug;

    /// <summary>
    /// Deserialization constructor. Used internally to instance an empty package build, that is then read using the Read() method.
    /// </summary>
    [DataConstructor]
    protected ProjectPackageBuild() { }

    public ProjectPackageBuild(string app, HostVersionSpec version, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any, string slug = null)
    {
      this.Host = new HostSpec(app, version, os, architecture);

      // Example: app "Rhino", version text V, os Windows, architecture Any gives "Rhino (V -
      // Windows)"; with both Any it gives "Rhino (V)".
      StringBuilder titleBuilder = new StringBuilder();
      titleBuilder.Append(app);
      titleBuilder.Append($" ({version}");
      if (os != TargetOS.Any || architecture != TargetArchitecture.Any)
      {
        titleBuilder.Append($" -");
        if (os != TargetOS.Any)
          titleBuilder.Append($" {os}");
        if (architecture != TargetArchitecture.Any)
          titleBuilder.Append($" {architecture}");
      }
      titleBuilder.Append(")");

      this.Title = titleBuilder.ToString();
      // The slug defaults to the generated title. The titled constructor replaces the title
      // afterwards, so its slug stays the generated title unless a slug is passed.
      this.Slug = Title;

      // A null or empty slug is treated as absent and leaves the flag unset.
      if (!string.IsNullOrEmpty(slug))
      {
        m_overridesSlug = true;
        this.Slug = slug;
      }
    }

    public ProjectPackageBuild(string title, string app, HostVersionSpec version, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any, string slug = null)
      : this(app, version, os, architecture, slug)
    {
      m_overridesTitle = true;
      this.Title = title;
    }

    public static bool operator !=(ProjectPackageBuild left, ProjectPackageBuild right)
    {
      return !(left == right);
    }

    public static bool operator ==(ProjectPackageBuild left, ProjectPackageBuild right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    /// <summary>
    /// Title is ignored, so builds differing only in title are equal.
    /// </summary>
    public virtual bool Equals(ProjectPackageBuild other)
    {
      if (other is null)
        return false;

      return Host.Equals(other.Host) && Slug.Equals(other.Slug);
    }

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      return Equals(obj as ProjectPackageBuild);
    }

    public override int GetHashCode()
    {
      // Objects that are equal share a Host, so they also share this hash.
      return Host.GetHashCode();
    }

    public override string ToString()
    {
      return $"{Title} ({Host})";
    }

    public void Read(IReader reader)
    {
      // Legacy fallback
      if (TryReadLegacyFormat(reader, out HostSpec hostSpec))
      {
        this.Host = hostSpec;
      }
      else
      {
        this.Host = reader.Read<HostSpec>("host");
      }

      // Produces the same default title and slug the constructor would, so the values stay stable
      // through a write and read cycle when nothing was overridden.
      var generated = new ProjectPackageBuild(Host.Name, Host.Version, Host.OS, Host.Architecture);
      this.Title = generated.Title;
      this.Slug = generated.Slug;

      if (reader.TryReadString("title", out string t))
      {
        m_overridesTitle = true;
        this.Title = t;
      }

      if (reader.TryReadString("slug", out string s))
      {
        m_overridesSlug = true;
        this.Slug = s;
      }
    }

    public void Write(IWriter writer)
    {
      // Always writes the current "host" layout, so a build read from the legacy layout is saved
      // in the new form.
      writer.Write("host", this.Host);

      if (m_overridesTitle)
        writer.WriteString("title", this.Title);

      if (m_overridesSlug)
        writer.WriteString("slug", this.Slug);
    }

    protected bool TryReadLegacyFormat(IReader reader, out HostSpec hostSpec)
    {
      hostSpec = null;

      // The presence of "appName" marks the legacy layout; a missing version, OS or architecture
      // falls back to Any. When it is absent, Read requires a "host" entry instead.
      if (reader.TryReadString("appName", out string appName))
      {
        string app = appName;
        HostVersionSpec appVersion = HostVersionSpec.Any;
        if (reader.TryRead("appVersion", out HostVersionSpec version))
          appVersion = version;

        TargetOS os = TargetOS.Any;
        if (reader.TryReadEnum("appOS", out TargetOS osv8))
          os = osv8;

        TargetArchitecture arch = TargetArchitecture.Any;
        if (reader.TryReadEnum("appArch", out TargetArchitecture archv8))
          arch = archv8;

        hostSpec = new HostSpec(app, appVersion, os, arch);
        return true;
      }

      return false;
    }
  }
}
