/*
 * Holds the package specs found in a script, tied to that code. The shared Empty instance has no
 * code and an empty package set.
 */
using Rhino.Runtime.Code.Text;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Environments;

public sealed class PackageSpecEntrySetResult : CodeSpecifierResult
{
    public static PackageSpecEntrySetResult Empty { get; } = new PackageSpecEntrySetResult();

    public PackageSpecEntrySet Packages { get; } = new(Array.Empty<PackageSpecEntry>());

    private PackageSpecEntrySetResult() : base(false) { }

    public PackageSpecEntrySetResult( ICode code, IEnumerable<PackageSpecEntry> packageSpecs ) : base(false, code)
    {
        Packages = new PackageSpecEntrySet(packageSpecs);
    }
}
