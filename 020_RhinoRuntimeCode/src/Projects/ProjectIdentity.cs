/*
 * Holds a project's descriptive identity and saves it through IReader and IWriter. Every public
 * setter replaces null with an empty or default value and then calls a matching virtual On...Set
 * hook, so subclasses can react to edits. The read path assigns fields directly and skips those
 * hooks. Read and Write visit the fields in one fixed order through per-field virtual methods that
 * subclasses can override. Name and version are always written; every other field is written only
 * when it holds content, so a key that is absent reads back as the field's default.
 */
using System;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectIdentity : ISerializable
  {
    #region Members

    /// <summary>
    /// Each field starts at an empty or default object rather than null, and the setters keep it
    /// that way.
    /// </summary>
    protected ImageSet m_image = ImageSet.Empty;
    protected string m_name = string.Empty;
    /// <summary>
    /// A new identity starts at ProjectVersion.Default, but assigning null to Version stores
    /// ProjectVersion.Zero instead.
    /// </summary>
    protected ProjectVersion m_version = ProjectVersion.Default;
    protected PublisherIdentity m_publisher = PublisherIdentity.Empty;
    protected string m_description = string.Empty;
    protected string[] m_tags = Array.Empty<string>();
    protected string m_copyright = string.Empty;
    protected string m_license = string.Empty;
    protected Uri m_url = StorageExtensions.EmptyUri;

    #endregion

    #region Properties

    public string Name
    {
      get => m_name;
      set
      {
        m_name = value ?? string.Empty;
        OnNameSet();
      }
    }

    public ProjectVersion Version
    {
      get => m_version;
      set
      {
        m_version = value ?? ProjectVersion.Zero;
        OnVersionSet();
      }
    }

    public PublisherIdentity Publisher
    {
      get => m_publisher;
      set
      {
        m_publisher = value ?? PublisherIdentity.Empty;
        OnPublisherSet();
      }
    }

    public string Description
    {
      get => m_description;
      set
      {
        m_description = value ?? string.Empty;
        OnDescriptionSet();
      }
    }

    /// <summary>
    /// The array is stored and returned by reference, so changing an element in place does not pass
    /// through this setter or OnTagsSet.
    /// </summary>
    public string[] Tags
    {
      get => m_tags;
      set
      {
        m_tags = value ?? Array.Empty<string>();
        OnTagsSet();
      }
    }

    public string Copyright
    {
      get => m_copyright;
      set
      {
        m_copyright = value ?? string.Empty;
        OnCopyrightSet();
      }
    }

    public string License
    {
      get => m_license;
      set
      {
        m_license = value ?? string.Empty;
        OnLicenseSet();
      }
    }

    public Uri Url
    {
      get => m_url;
      set
      {
        m_url = value ?? StorageExtensions.EmptyUri;
        OnUrlSet();
      }
    }

    public ImageSet Image
    {
      get => m_image;
      set
      {
        m_image = value ?? ImageSet.Empty;
        OnImageSet();
      }
    }

    #endregion

    #region Constructors

    [DataConstructor]
    public ProjectIdentity() { }

    /// <summary>
    /// Throws ArgumentNullException for a null or empty name, although the Name setter later
    /// accepts null and stores an empty string. A null version becomes Zero. Fields are assigned
    /// directly, so no hook runs.
    /// </summary>
    public ProjectIdentity(string name, ProjectVersion version)
    {
      if (string.IsNullOrEmpty(name))
        throw new ArgumentNullException(nameof(name));

      m_name = name;
      m_version = version ?? ProjectVersion.Zero;
    }

    /// <summary>
    /// Copies field values without running any hook; the tags array is the same instance as the
    /// source's, so an element changed in one shows in the other.
    /// </summary>
    public ProjectIdentity(ProjectIdentity identity)
    {
      m_name = identity.m_name;
      m_version = identity.m_version;
      m_publisher = identity.m_publisher;
      m_description = identity.m_description;
      m_tags = identity.m_tags;
      m_copyright = identity.m_copyright;
      m_license = identity.m_license;
      m_url = identity.m_url;
      m_image = identity.m_image;
    }

    #endregion

    #region Comparers

    public static bool operator !=(ProjectIdentity left, ProjectIdentity right)
    {
      return !(left == right);
    }

    /// <summary>
    /// A null left side equals only a null right side; otherwise the typed Equals overload decides,
    /// and it returns false for a null right side.
    /// </summary>
    public static bool operator ==(ProjectIdentity left, ProjectIdentity right)
    {
      if (left is null) 
        return right is null;

      return left.Equals(right);
    }

    /// <summary>
    /// Compares every field except Tags. Example: two identities with the same name, version and
    /// publisher but tags [a] and [b] are equal.
    /// </summary>
    public virtual bool Equals(ProjectIdentity other)
    {
      if (other is null)
        return false;

      return m_name.Equals(other.m_name) &&
             m_version.Equals(other.m_version) &&
             m_publisher.Equals(other.m_publisher) &&
             m_description.Equals(other.m_description) &&
             m_copyright.Equals(other.m_copyright) &&
             m_license.Equals(other.m_license) &&
             m_url.Equals(other.m_url) &&
             m_image.Equals(other.m_image);
    }

    /// <summary>
    /// An object that is not a ProjectIdentity becomes null through the as cast and compares false.
    /// </summary>
    public override bool Equals(object obj)
    {
      if (obj == null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      return Equals(obj as ProjectIdentity);
    }

    /// <summary>
    /// Hashes only the publisher. Equal identities have equal publishers, so equal objects still
    /// get equal hash codes, but all identities from one publisher share one hash.
    /// </summary>
    public override int GetHashCode()
    {
      return m_publisher.GetHashCode();
    }

    public override string ToString()
    {
      return $"{Name} ({Version})";
    }

    #endregion

    #region Helpers

    /// <summary>
    /// Hooks called after each public setter stores its value; they are empty here so subclasses
    /// can override them.
    /// </summary>
    protected virtual void OnNameSet() { }
    protected virtual void OnVersionSet() { }
    protected virtual void OnPublisherSet() { }
    protected virtual void OnDescriptionSet() { }
    protected virtual void OnTagsSet() { }
    protected virtual void OnCopyrightSet() { }
    protected virtual void OnLicenseSet() { }
    protected virtual void OnUrlSet() { }
    protected virtual void OnImageSet() { }

    #endregion

    #region ISerializable support

    /// <summary>
    /// Uses the same keys and order as Write. A subclass can override one Read... method to change
    /// how a single field is read.
    /// </summary>
    public virtual void Read(IReader reader)
    {
      ReadName(reader, "name");
      ReadVersion(reader, "version");
      ReadPublisher(reader, "publisher");
      ReadDescription(reader, "description");
      ReadTags(reader, "tags");
      ReadCopyright(reader, "copyright");
      ReadLicense(reader, "license");
      ReadUrl(reader, "url");
      ReadImage(reader, "image");
    }

    /// <summary>
    /// Name and version are read without a Try check. The optional fields below keep their current
    /// values when their key is absent.
    /// </summary>
    protected virtual void ReadName(IReader reader, string name)
    {
      m_name = reader.ReadString(name);
    }

    protected virtual void ReadVersion(IReader reader, string name)
    {
      m_version = reader.Read<ProjectVersion>(name);
    }

    /// <summary>
    /// A publisher that is present but not IsValid is ignored and the current one is kept, which
    /// matches the IsValid check in WritePublisher.
    /// </summary>
    protected virtual void ReadPublisher(IReader reader, string name)
    {
      if (reader.TryRead(name, out PublisherIdentity publisher))
      {
        if (publisher.IsValid)
          m_publisher = publisher;
      }
    }

    protected virtual void ReadDescription(IReader reader, string name)
    {
      if (reader.TryReadString(name, out string description))
      {
        m_description = description;
      }
    }

    protected virtual void ReadTags(IReader reader, string name)
    {
      if (reader.TryReadStringArray(name, out string[] tags))
      {
        m_tags = tags;
      }
    }

    protected virtual void ReadCopyright(IReader reader, string name)
    {
      if (reader.TryReadString(name, out string copyright))
      {
        m_copyright = copyright;
      }
    }

    protected virtual void ReadLicense(IReader reader, string name)
    {
      if (reader.TryReadString(name, out string license))
      {
        m_license = license;
      }
    }

    protected virtual void ReadUrl(IReader reader, string name)
    {
      if (reader.TryReadUri(name, out Uri url))
      {
        m_url = url;
      }
    }

    protected virtual void ReadImage(IReader reader, string name)
    {
      if (reader.TryRead(name, out ImageSet image))
      {
        m_image = image;
      }
    }

    /// <summary>
    /// A field skipped here stays at its prior value on Read, which for a newly built instance is
    /// its empty default.
    /// </summary>
    public virtual void Write(IWriter writer)
    {
      WriteName(writer, "name");
      WriteVersion(writer, "version");
      WritePublisher(writer, "publisher");
      WriteDescription(writer, "description");
      WriteTags(writer, "tags");
      WriteCopyright(writer, "copyright");
      WriteLicense(writer, "license");
      WriteUrl(writer, "url");
      WriteImage(writer, "image");
    }

    protected virtual void WriteName(IWriter writer, string name)
    {
      writer.WriteString(name, m_name);
    }

    protected virtual void WriteVersion(IWriter writer, string name)
    {
      writer.Write(name, m_version);
    }

    protected virtual void WritePublisher(IWriter writer, string name)
    {
      if (Publisher != null && m_publisher.IsValid)
        writer.Write(name, m_publisher);
    }

    /// <summary>
    /// Whitespace counts as empty. A description of three spaces is not written, so reading it back
    /// into a new instance gives an empty string.
    /// </summary>
    protected virtual void WriteDescription(IWriter writer, string name)
    {
      if (!string.IsNullOrWhiteSpace(m_description))
        writer.WriteString(name, m_description);
    }

    protected virtual void WriteTags(IWriter writer, string name)
    {
      if (m_tags.Length > 0)
        writer.WriteStringArray(name, m_tags);
    }

    protected virtual void WriteCopyright(IWriter writer, string name)
    {
      if (!string.IsNullOrWhiteSpace(m_copyright))
        writer.WriteString(name, m_copyright);
    }

    protected virtual void WriteLicense(IWriter writer, string name)
    {
      if (!string.IsNullOrWhiteSpace(m_license))
        writer.WriteString(name, m_license);
    }

    /// <summary>
    /// The URL is left out when it equals StorageExtensions.EmptyUri, the value the setter stores
    /// in place of null.
    /// </summary>
    protected virtual void WriteUrl(IWriter writer, string name)
    {
      if (m_url != null && !m_url.Equals(StorageExtensions.EmptyUri))
        writer.WriteUri(name, m_url);
    }

    /// <summary>
    /// Only an image set with HasImage is written; ReadImage restores it through TryRead.
    /// </summary>
    protected virtual void WriteImage(IWriter writer, string name)
    {
      if (m_image.HasImage)
        writer.Write(name, m_image);
    }

    #endregion

  }
}
