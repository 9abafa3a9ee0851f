using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Arguments for describing packages during load events
	/// </summary>
	public class PackagesEventArgs : EventArgs
	{
		/// <summary>
		/// Packages that are in consideration for this event
		/// </summary>
		public IPackage[] Packages { get; }

		/// <summary>
		/// Create a new instance of <see cref="PackagesEventArgs"/>
		/// </summary>
		/// <param name="package">Package involved in this event</param>
		public PackagesEventArgs(IPackage package)
		{
			// A null package still gives a one-element array, holding null.
			Packages = new IPackage[] { package };
		}

		/// <summary>
		/// Create a new instance of <see cref="PackagesEventArgs"/>
		/// </summary>
		/// <param name="packages">Collection of packages involved in this event</param>
		public PackagesEventArgs(IEnumerable<IPackage> packages)
		{
			// A snapshot is taken, so later changes to the source sequence are not reflected. A
			// null sequence throws ArgumentNullException from ToArray.
			Packages = packages.ToArray();
		}
	}
}
