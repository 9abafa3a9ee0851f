using Rhino.Runtime.Code.Serialization;
using NuGet.Versioning;
using System;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Describes a NuGet package version
	/// </summary>
	public class NuGetPackageVersion : PackageVersion
	{
		/// <summary>
		/// Gets a <see cref="NuGetVersion"/> value.
		/// Indicates the NuGet version equivalent
		/// </summary>
		public NuGetVersion NuGetVersion { get; protected set; }

		/// <summary>
		/// Create <see cref="NuGetPackageVersion"/> instance from a NuGet version
		/// </summary>
		/// <param name="version">NuGet version</param>
		/// <returns>NuGet package version</returns>
		public static NuGetPackageVersion CreateFrom(NuGetVersion version)
		{
			// A blank release label means a stable version, so no prerelease text is passed on.
			if (string.IsNullOrWhiteSpace(version.Release))
				return new NuGetPackageVersion(version);
			return new NuGetPackageVersion(version, version.Release);
		}

		/// <summary>
		/// Create <see cref="NuGetVersion"/> instance from Rhino.Runtime.Code data
		/// </summary>
		/// <param name="major">major version</param>
		/// <param name="minor">minor version</param>
		/// <param name="patch">patch version</param>
		/// <param name="prerelease">pre-release text</param>
		/// <param name="build">build version</param>
		/// <returns>NuGet version</returns>
		public static NuGetVersion CreateNuGetVersion(int major, int minor, int patch, string prerelease, int build)
		{
			// Negative parts count as absent. (1, 2, -1, null, -1) gives Version(1, 2). A
			// non-negative build with a negative patch still reaches the four-part Version, which
			// rejects negative components.
			if (build >= 0)
				return new NuGetVersion(new Version(major, minor, patch, build), prerelease);
			if (patch >= 0) 
				return new NuGetVersion(new Version(major, minor, patch), prerelease);
			return new NuGetVersion(new Version(major, minor), prerelease);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="version">NuGet package version to use as model</param>
		/// <param name="prerelease">Prerelease text</param>
		protected NuGetPackageVersion(NuGetVersion version, string prerelease) : base(version.Major, version.Minor, version.Patch, prerelease, version.Revision)
		{
			// Keeps the given NuGetVersion instance rather than building one from the base fields.
			// NuGet's Revision is used as the build value.
			NuGetVersion = version;
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="version">NuGet package version to use as model</param>
		protected NuGetPackageVersion(NuGetVersion version) : base(version.Major, version.Minor, version.Patch, version.Revision)
		{
			NuGetVersion = version;
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Mimor version value</param>
		public NuGetPackageVersion(int major, int minor) : base(major, minor)
		{
			// A null release label gives a stable NuGetVersion with no prerelease part.
			NuGetVersion = new NuGetVersion(new Version(major, minor), releaseLabel: null);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Mimor version value</param>
		/// <param name="prerelease">Prerelease text</param>
		public NuGetPackageVersion(int major, int minor, string prerelease) : base(major, minor, prerelease)
		{
			NuGetVersion = new NuGetVersion(new Version(major, minor), prerelease);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Minor version value</param>
		/// <param name="patch">Patch version value</param>
		public NuGetPackageVersion(int major, int minor, int patch) : base(major, minor, patch)
		{
			NuGetVersion = new NuGetVersion(new Version(major, minor, patch), releaseLabel: null);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Minor version value</param>
		/// <param name="patch">Patch version value</param>
		/// <param name="prerelease">Prerelease text</param>
		public NuGetPackageVersion(int major, int minor, int patch, string prerelease) : base(major, minor, patch, prerelease)
		{
			NuGetVersion = new NuGetVersion(new Version(major, minor, patch), prerelease);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Minor version value</param>
		/// <param name="patch">Patch version value</param>
		/// <param name="prerelease">Prerelease text</param>
		/// <param name="build">Build version value</param>
		public NuGetPackageVersion(int major, int minor, int patch, string prerelease, int build) : base(major, minor, patch, prerelease, build)
		{
			NuGetVersion = new NuGetVersion(new Version(major, minor, patch, build), prerelease);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="major">Major version value</param>
		/// <param name="minor">Minor version value</param>
		/// <param name="patch">Patch version value</param>
		/// <param name="build">Build version value</param>
		public NuGetPackageVersion(int major, int minor, int patch, int build) : base(major, minor, patch, build)
		{
			NuGetVersion = new NuGetVersion(new Version(major, minor, patch, build), releaseLabel: null);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="version">Version text</param>
		public NuGetPackageVersion(string version) : base(version)
		{
			// The base constructor has parsed the text. The NuGet form is rebuilt from those
			// fields, so missing patch or build parts use the shorter Version forms.
			NuGetVersion = CreateNuGetVersion(Major, Minor, Patch, PreRelease, Build);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="version">Version value</param>
		public NuGetPackageVersion(Version version) : base(version)
		{
			NuGetVersion = new NuGetVersion(version, releaseLabel: null);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageVersion"/> instance
		/// </summary>
		/// <param name="version">Version value</param>
		public NuGetPackageVersion(NuGetPackageVersion version) : base(version)
		{
			NuGetVersion = version.NuGetVersion;
		}

		/// <summary>
		/// De-serialize from binary stream via <paramref name="reader"/>
		/// </summary>
		/// <param name="reader">Binary reader</param>
		public override void Read(IReader reader)
		{
			base.Read(reader);
			// Only the base fields come back from the stream. NuGetVersion is derived from them,
			// so this must follow base.Read.
			NuGetVersion = CreateNuGetVersion(Major, Minor, Patch, PreRelease, Build);
		}
	}
}
