/*
 * Package metadata base for packages found at a filesystem location; the shorter constructors
 * funnel into the five-argument one, filling version zero and an empty description where omitted,
 * and that one rejects blank paths before storing the normalized location.
 */
using System;
using System.IO;
using System.Text;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  /// <inheritdoc cref="IPackageByPathInfo" />
  public abstract class PackageByPathInfo : PackageInfo, IPackageByPathInfo
  {
    public string Location
    {
      get;
      protected set;
    }

    /// <summary>
    /// Uses the path's file name as both Id and title, so a path ending in lib.dll gives Id and
    /// title lib.dll.
    /// </summary>
    protected PackageByPathInfo(string path) : base(Path.GetFileName(path), PackageVersion.Zero, Path.GetFileName(path)) { }

    protected PackageByPathInfo(string id, string title, string path) : this(id, PackageVersion.Zero, title, string.Empty, path) { }

    protected PackageByPathInfo(string id, PackageVersion version, string title, string path) : this(id, version, title, string.Empty, path) { }

    protected PackageByPathInfo(string id, string title, string description, string path) : this(id, PackageVersion.Zero, title, description, path) { }

    /// <inheritdoc />
    protected PackageByPathInfo(string id, PackageVersion version, string title, string description, string path)
    {
      if (string.IsNullOrWhiteSpace(path))
        throw new ArgumentNullException(nameof(path));

      Id = id;
      Version = version;
      Title = title;
      Description = description;
      Location = path.ToNormPath();
    }

    /// <inheritdoc />
    protected PackageByPathInfo(PackageByPathInfo pinfo) : base(pinfo)
    {
      // Copies Location after the base constructor has copied the other metadata; the path is not
      // normalized again.
      Location = pinfo.Location;
    }

    /// <inheritdoc />
    public override string ToString()
    {
      var sb = new StringBuilder(base.ToString());
      sb.Append(" @ ");
      sb.Append(Location);
      return sb.ToString();
    }
  }
}
