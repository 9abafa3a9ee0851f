/*
 * Exposes a single shared .NET library environment. Listing environments and the "default"
 * identity both resolve to Shared, and creating or deleting environments is not supported.
 * Directives are built as LibraryFileSpec entries from raw text, package infos or specs. Each
 * Connect call returns a new connection over Shared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Platform;

namespace Rhino.Runtime.Code.Environments
{
  public class LibraryFileEnvirons : Environs<LibraryFileEnviron, LibraryFileSpec, LibraryFile, LibraryFileEnvironConnection>
  {
    public override EnvironsIdentity Id { get; } = new(".NET Library", "rhinocode.builtin.lib");

    public override LibraryFileEnviron Shared { get; } = new LibraryFileEnviron();

    public static LibraryFileEnvirons User { get; } = new LibraryFileEnvirons();

    public override IEnumerable<LibraryFileEnviron> QueryEnvirons()
    {
      yield return Shared;
    }

    public override LibraryFileEnviron OfIdentity(string id)
    {
      // A null id is compared as empty, so only the exact text "default" yields Shared and
      // anything else yields null.
      return (id ?? string.Empty) == "default" ? Shared : null;
    }

    public override LibraryFileEnviron CreateEnviron(string id)
    {
      throw new NotSupportedException();
    }

    public override bool DeleteEnviron(LibraryFileEnviron environ)
    {
      throw new NotSupportedException();
    }

    public override IEnumerable<PackageSpecDirective> GetDirectives(string directiveText)
    {
      var spec = new LibraryFileSpec(directiveText);
      yield return CreateDirectiveOfFamily(spec, directiveText);
    }

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<IPackageInfo> pkgInfos)
    {
      // Only path-based infos are kept. Platform packages and loaded assemblies are referenced by
      // their Id, and any other file is referenced by its Location on disk.
      return GetDirectives(pkgInfos.OfType<IPackageByPathInfo>().Select(
        pi => pi is not PlatformPackage && pi is not LoadedLibraryFile
        ? new LibraryFileSpec(pi.Location)
        : new LibraryFileSpec(pi.Id)
      ));
    }

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<PackageSpec> pkgSpecs)
    {
      return GetDirectivesFromPackagePathSpecs(pkgSpecs);
    }

    public override LibraryFileEnvironConnection Connect(ConnectionContext context)
    {
      // The context does not choose the environment, and each connection builds its own cache.
      return new LibraryFileEnvironConnection(Shared, context);
    }
  }
}
