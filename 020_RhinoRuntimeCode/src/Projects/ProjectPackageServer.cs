using Rhino.Runtime.Code.Serialization;
using System;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Projects
{

  /// <summary>
  /// Package server entry in the project manifest.
  /// Provide basic data about a single server: id and title only.
  /// You can then add some metadata or reuse existing IPackageServer instances.
  /// This class is immutable (empty constructor aside)
  /// </summary>
  public class ProjectPackageServer : IEquatable<ProjectPackageServer>, ISerializable
  {
    /// <summary>
    /// Get an empty package server.
    /// </summary>
    public static ProjectPackageServer None { get; } = new ProjectPackageServer
    {
      Id = string.Empty,
      Title = string.Empty,
    };

    public string Id { get; protected set; } = string.Empty;
    public string Title { get; protected set; } = string.Empty;
    public bool NeedsAuth { get; protected set; }

    /// <summary>
    /// Deserialization constructor. Used internally to instance an empty package server, that is then read using the Read() method.
    /// </summary>
    [DataConstructor]
    protected ProjectPackageServer() { }

    /// <summary>
    /// Build from values.
    /// </summary>
    /// <param name="id">Id</param>
    /// <param name="title">Title</param>
    public ProjectPackageServer(string id, string title)
    {
      // Whitespace-only values are rejected too, so a server built this way never has a blank Id
      // or Title; only the static None and Read can produce empty ones.
      if (string.IsNullOrWhiteSpace(id))
        throw new ArgumentException("Id can not be null or empty", "id");

      if (string.IsNullOrWhiteSpace(title))
        throw new ArgumentException("Title can not be null or empty", "title");

      this.Id = id;
      this.Title = title;
    }

    /// <summary>
    /// Called before any packages are installed into a project.
    /// At this point no authentication UI should be shown to the user.
    /// Return false when your authentication failed or recovery is not possible.
    /// </summary>
    /// <returns>true if authentication succeeded and going forward with the pipeline is possible, false otherwise.</returns>
    public virtual Task<bool> TryAuthInto()
    {
      // Default requires no authentication and lets installation proceed; override for servers
      // that need credentials.
      return Task.FromResult(true);
    }

    /// <summary>
    /// Called before any packages are removed from a project.
    /// At this point no authentication UI should be shown to the user.
    /// Return false when your authentication failed or recovery is not possible
    /// </summary>
    /// <returns>true if authentication succeeded and going forward with the pipeline is possible, false otherwise.</returns>
    public virtual Task<bool> TryAuthOut()
    {
      // Default lets removal proceed without authentication; override alongside TryAuthInto when a
      // server needs it.
      return Task.FromResult(true);
    }

    #region serialization

    public static bool operator !=(ProjectPackageServer left, ProjectPackageServer right)
    {
      return !(left == right);
    }

    public static bool operator ==(ProjectPackageServer left, ProjectPackageServer right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    public virtual bool Equals(ProjectPackageServer other)
    {
      if (other is null)
        return false;

      // Servers compare by Id only; Title and NeedsAuth are ignored, and GetHashCode hashes Id to
      // match.
      return Id.Equals(other.Id);
    }

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      return Equals(obj as ProjectPackageServer);
    }

    public override int GetHashCode()
    {
      return Id.GetHashCode();
    }

    #endregion serialization

    public virtual void Read(IReader reader)
    {
      // ReadString is used for both keys, so id and title are required entries here, and the
      // constructor's blank checks are not applied.
      this.Id = reader.ReadString("id");
      this.Title = reader.ReadString("title");
    }

    public virtual void Write(IWriter writer)
    {
      // NeedsAuth is not written, so it never round-trips through the manifest.
      writer.WriteString("id", this.Id);
      writer.WriteString("title", this.Title);
    }
  }
}
