/*
 * Package base for packages identified by a filesystem location, storing the path in normalized
 * form and reusing the package Id as its title.
 */
using System;
using System.IO;
using System.Text;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  /// <inheritdoc cref="IPackageByPathInfo" />
  public abstract class PackageByPath : Package, IPackageByPathInfo
  {
    public string Location
    {
      get;
      protected set;
    }

    /// <summary>
    /// Takes Id from the path's file name with version zero; unlike the other constructor, a blank
    /// path is not rejected here.
    /// </summary>
    protected PackageByPath(string path) : base(Path.GetFileName(path), PackageVersion.Zero)
    {
      Location = path.ToNormPath();
      Title = Id;
    }

    protected PackageByPath(string id, PackageVersion version, string path) : base(id, version)
    {
      if (string.IsNullOrWhiteSpace(path))
        throw new ArgumentNullException(nameof(path));

      Location = path.ToNormPath();
      Title = Id;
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
