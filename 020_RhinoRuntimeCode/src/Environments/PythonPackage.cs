/*
 * Package for Python requirements whose constructors normalize the Id through
 * PythonPackageSpec.GetNormId, keeping any split-off extra in Extra, and which report no libraries
 * or files.
 */
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Environments
{
  public class PythonPackage : Package
  {
    public string Extra
    {
      get;
    }  = string.Empty;

    /// <inheritdoc/>
    public PythonPackage(string id, string version) : base(id, version)
    {
      // Runs after the base constructor, so the base-assigned Id is replaced by its normalized
      // form.
      Id = PythonPackageSpec.GetNormId(Id, out string extra);
      Extra = extra;
    }

    /// <inheritdoc/>
    public PythonPackage(string id, System.Version version) : base(id, version)
    {
      Id = PythonPackageSpec.GetNormId(Id, out string extra);
      Extra = extra;
    }

    /// <inheritdoc/>
    public PythonPackage(string id, PackageVersion version) : base(id, version)
    {
      Id = PythonPackageSpec.GetNormId(Id, out string extra);
      Extra = extra;
    }

    /// <inheritdoc/>
    public PythonPackage(PythonPackage package) : base(package)
    {
      // Copying from another PythonPackage reuses its already normalized Id and Extra instead of
      // splitting again.
      Extra = package.Extra;
    }

    /// <inheritdoc/>
    public PythonPackage(Package package) : base(package)
    {
      Id = PythonPackageSpec.GetNormId(Id, out string extra);
      Extra = extra;
    }

    /// <inheritdoc/>
    public override IEnumerable<string> GetLibraries(TargetFramework framework, TargetArchitecture architecture)
    {
      return Enumerable.Empty<string>();
    }

    /// <inheritdoc/>
    public override IEnumerable<string> GetFiles()
    {
      return Enumerable.Empty<string>();
    }

    /// <inheritdoc/>
    public override IEnumerable<string> GetFiles(string path)
    {
      return Enumerable.Empty<string>();
    }

    /// <inheritdoc />
    public override string ToString()
    {
      string baseString = base.ToString();

      if (string.IsNullOrEmpty(Extra))
        return baseString;

      // Reinserts the extra after every occurrence of Id in the base text, since Id itself no
      // longer carries it.
      return baseString.Replace(Id, Id + Extra);
    }
  }
}
