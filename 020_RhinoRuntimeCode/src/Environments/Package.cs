using Rhino.Runtime.Code.Exceptions;
using Rhino.Runtime.Code.Extensions;
using Rhino.Runtime.Code.Serialization;

using System;
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Defines a general package base class
	/// </summary>
	public abstract class Package : PackageInfo, IPackage
	{

		/// <summary>
		/// Create new package instance
		/// </summary>
		/// <param name="id">Package ID</param>
		/// <param name="version">Version number</param>
		protected Package(string id, string version)
		{
			// Blank or whitespace ids are rejected, and they raise ArgumentNullException even when
			// not null.
			if (string.IsNullOrWhiteSpace(id))
			{
				throw new ArgumentNullException(nameof(id));
			}
			else if (null == version)
			{
				throw new ArgumentNullException(nameof(version));
			}

			Id = id;
			// Only null is rejected here. Any other text, including empty, is left to
			// PackageVersion to parse.
			Version = new PackageVersion(version);
			// Newly constructed packages always start as Available.
			Availability = PackageAvailability.Available;
		}

		/// <summary>
		/// Create new package instance
		/// </summary>
		/// <param name="id">Package ID</param>
		/// <param name="version">Version number</param>
		protected Package(string id, Version version)
		{
			if (string.IsNullOrWhiteSpace(id))
			{
				throw new ArgumentNullException(nameof(id));
			}
			else if (null == version)
			{
				throw new ArgumentNullException(nameof(version));
			}

			Id = id;
			Version = new PackageVersion(version);
			Availability = PackageAvailability.Available;
		}

		/// <summary>
		/// Create new package instance
		/// </summary>
		/// <param name="id">Package ID</param>
		/// <param name="version">Version number</param>
		protected Package(string id, PackageVersion version)
		{
			if (string.IsNullOrWhiteSpace(id))
			{
				throw new ArgumentNullException(nameof(id));
			}
			else if (null == version)
			{
				throw new ArgumentNullException(nameof(version));
			}

			Id = id;
			// Stores the given instance, so this package and the caller share the same
			// PackageVersion object.
			Version = version;
			Availability = PackageAvailability.Available;
		}

		/// <summary>
		/// Create new package instance
		/// </summary>
		/// <param name="package">Package to clone</param>
		protected Package(Package package) : base(package) { }

		/// <summary>
		/// Enumerate the package library file names and paths for a specific <see cref="TargetFramework"/> and <see cref="TargetArchitecture"/>
		/// </summary>
		/// <param name="framework">Target framework</param>
		/// <param name="architecture">Target architecture</param>
		/// <returns>An <see cref="IEnumerable{String}"/></returns>
		public abstract IEnumerable<string> GetLibraries(TargetFramework framework, TargetArchitecture architecture);

		/// <summary>
		/// Enumerate all of the files that are part of the package
		/// </summary>
		/// <returns>An <see cref="IEnumerable{String}"/> that enumerates all paths and names of files within package</returns>
		public abstract IEnumerable<string> GetFiles();

		/// <summary>
		/// Enumerate all of the files that are part of the package at a specific path
		/// </summary>
		/// <returns>An <see cref="IEnumerable{String}"/> that enumerates all paths and names of files within package</returns>
		public abstract IEnumerable<string> GetFiles(string path);
	}
}
