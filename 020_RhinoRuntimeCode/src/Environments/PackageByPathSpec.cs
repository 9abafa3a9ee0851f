/*
 * Describes a package found by a filesystem path, storing the ToNormPath-normalized path as
 * Location beside the base id and version. Subclasses decide how that path is resolved through an
 * IPathResolver.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;
using System.IO;
using System.Text;

namespace Rhino.Runtime.Code.Environments
{
  public abstract class PackageByPathSpec : PackageSpec
  {
    public string Location { get; protected set; }

    protected PackageByPathSpec() : base() { }

    /// <summary>
    /// The package id is the last segment of the path, so a path ending in a folder named numpy
    /// gives the id numpy, while Location keeps the whole normalized path.
    /// </summary>
    public PackageByPathSpec(string path) : base(Path.GetFileName(path)) => Location = path.ToNormPath();

    public PackageByPathSpec(string id, string path) : base(id) => Location = path.ToNormPath();

    public PackageByPathSpec(string id, string version, string path) : base(id, version) => Location = path.ToNormPath();

    public PackageByPathSpec(string id, PackageVersionSpec version, string path) : base(id, version) => Location = path.ToNormPath();

    public PackageByPathSpec(PackageByPathSpec packageSpec) : base(packageSpec) => Location = packageSpec.Location;

    /// <summary>
    /// A plain spec has no path of its own, so its Id is used as the location.
    /// </summary>
    public PackageByPathSpec(PackageSpec packageSpec) : base(packageSpec) => Location = packageSpec.Id;

    /// <summary>
    /// Appends " @ " and the location to the base spec string.
    /// </summary>
    public override string ToPackageSpecString()
    {
      var sb = new StringBuilder(base.ToPackageSpecString());
      sb.Append(" @ ");
      sb.Append(Location);
      return sb.ToString();
    }

    public abstract bool TryResolvePath(IPathResolver resolver, out PackageByPathSpec resolvedSpec);
  }
}
