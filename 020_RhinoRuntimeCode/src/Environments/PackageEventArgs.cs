using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>A base class for all package events in used in <see cref="Code"/> instances.</summary>
    public abstract class PackageEventArgs : EventArgs
    {
        /// <summary>
        /// Protected so only the package event types derive from it.
        /// </summary>
        protected PackageEventArgs() { }
    }

    /// <summary>Arguments for after a package has been installed.</summary>
    public class PackageInstalledEventArgs : PackageEventArgs
    {
        /// <summary>
        /// The package that finished installing.
        /// </summary>
        public IPackage Package { get; }

        public PackageInstalledEventArgs(IPackage package)
        {
            Package = package;
        }
    }

    /// <summary>An event argument for when a package has been removed.</summary>
    public class PackageRemovedEventArgs : PackageEventArgs
    {
        /// <summary>
        /// The package that was removed.
        /// </summary>
        public IPackage Package { get; }

        public PackageRemovedEventArgs(IPackage package)
        {
            Package = package;
        }
    }

    /// <summary>An event arg for a restoration of a code's packages.</summary>
    public class PackagesRestoredEventArgs : PackageEventArgs
    {
        /// <summary>
        /// The code whose packages were restored.
        /// </summary>
        public Code Code { get; }

        public IEnumerable<IPackage> Packages { get; }

        public PackagesRestoredEventArgs(Code code, IEnumerable<IPackage> packages)
        {
            Code = code;
            // The sequence is stored as given, not copied, so a lazy source is enumerated on each
            // read.
            Packages = packages;
        }
    }
}
