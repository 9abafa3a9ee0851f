using System;
using System.Text.RegularExpressions;

using NuGet.Packaging.Core;
using NuGet.Versioning;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Describes a NuGet package specification
	/// </summary>
	public class NuGetPackageSpec : PackageSpec
	{
		/// <summary>
		/// Create a NuGet package identity from a package specification
		/// </summary>
		/// <param name="spec">Package specification</param>
		/// <returns>NuGet <see cref="PackageIdentity"/></returns>
		public static PackageIdentity CreateNuGetIdentity(PackageSpec spec)
		{
			return CreateNuGetIdentity(spec.Id, spec.Version);
		}

		/// <summary>
		/// Create a NuGet package identity from a Rhino.Runtime.Code package spec and version
		/// </summary>
		/// <param name="id">Package specification id</param>
		/// <param name="version">Package specification version</param>
		/// <returns>NuGet <see cref="PackageIdentity"/></returns>
		public static PackageIdentity CreateNuGetIdentity(string id, PackageVersionSpec version)
		{
			// PackageVersionSpec.Any has no concrete version, so it becomes "0" and the identity
			// carries the lowest version. Any other spec must print text that NuGetVersion can
			// parse, or construction throws.
			string ver = version == PackageVersionSpec.Any ? "0" : version.ToVersionString();
			return new PackageIdentity(id, new NuGetVersion(ver));
		}

		/// <summary>
		/// Gets a <see cref="PackageIdentity"/> value.
		/// Indicates the associated NuGet package identification.
		/// </summary>
		public PackageIdentity NuGetPackageId { get; private set; }

		/// <summary>
		/// Data constructor.
		/// </summary>
		[Serialization.DataConstructor]
		protected NuGetPackageSpec() { }

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="spec">package name and version spec</param>
		public NuGetPackageSpec(string spec) : base(ParseSpec(spec))
		{
			// ParseSpec has already run in the base constructor, so Id and Version here are the
			// parsed values, not the raw spec text.
			NuGetPackageId = CreateNuGetIdentity(Id, Version);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package Id</param>
		/// <param name="version">Version value</param>
		public NuGetPackageSpec(string id, string version) : base(id, version)
		{
			NuGetPackageId = CreateNuGetIdentity(Id, Version);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package id</param>
		/// <param name="version">Version spec</param>
		public NuGetPackageSpec(string id, PackageVersionSpec version) : base(id, version)
		{
			NuGetPackageId = CreateNuGetIdentity(Id, Version);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="pkgInfo">Package information instance</param>
		public NuGetPackageSpec(IPackageInfo pkgInfo) : base(pkgInfo.Id, (PackageVersionSpec)pkgInfo.Version, VersionCompareRule.NewerThanOrEqual)
		{
			NuGetPackageId = CreateNuGetIdentity(Id, Version);
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="pkgSpec">NuGet package spec</param>
		public NuGetPackageSpec(NuGetPackageSpec pkgSpec) : base(pkgSpec)
		{
			// Reuses the source identity instead of rebuilding it from Id and Version.
			NuGetPackageId = pkgSpec.NuGetPackageId;
		}

		/// <summary>
		/// Create new <see cref="NuGetPackageSpec"/> instance
		/// </summary>
		/// <param name="pkgSpec">package spec instance</param>
		public NuGetPackageSpec(PackageSpec pkgSpec) : base(pkgSpec)
		{
			NuGetPackageId = CreateNuGetIdentity(Id, Version);
		}

		/// <summary>
		/// Package spec string
		/// </summary>
		public override string ToPackageSpecString()
		{
			// Only Equal and NewerThanOrEqual print in the NuGet "Id, version" form. Both print
			// the same text, so the rule itself is not kept in the string. Every other rule uses
			// the base format.
			switch (CompareRule)
			{
				case VersionCompareRule.Exact:
				case VersionCompareRule.NewerThanOrEqual:
					{
						// A spec with no concrete version falls through to the base format.
						if (PackageVersionSpec.Any != Version)
						{
							return Id + ", " + Version.ToVersionString();
						}
					}
					break;
			}
			return base.ToPackageSpecString();
		}

		/// <summary>
		/// Package string
		/// </summary>
		public override string ToPackageString()
		{
			switch (CompareRule)
			{
				case VersionCompareRule.Exact:
				case VersionCompareRule.NewerThanOrEqual:
					{
						if (PackageVersionSpec.Any != Version)
						{
							return Id + ", " + Version.ToVersionString();
						}
					}
					break;
			}

			return base.ToPackageString();
		}

		/// <summary>
		/// Analyze <paramref name="specText"/> to create a usable NuGet package spec
		/// </summary>
		/// <param name="specText">Spec text value</param>
		/// <returns>Usable package spec</returns>
		/// <exception cref="ArgumentException">When the spec text is invalid</exception>
		protected static string ParseSpec(string specText)
		{
			// The pattern is not anchored, so it matches the first run of text that fits. A null
			// specText throws from Regex.Match before this check.
			Match match = s_nugetParser.Match(specText);
			if (null != match && match.Success)
			{
				return GetNuGetSpec(match);
			}
			throw new ArgumentException("Invalid NuGet specification. Follow \"PackageName, 1.2.3\" format.");
		}

		/// <summary>
		/// Get a NuGet package spec from a <paramref name="match"/>
		/// </summary>
		/// <param name="match">Regex match instance</param>
		/// <returns>NuGet package spec</returns>
		/// <exception cref="ArgumentException">When the match is invalid</exception>
		protected static string GetNuGetSpec(Match match)
		{
			string value = (match.Groups["id"].Value ?? string.Empty).Trim();
			string compare = match.Groups["compare"].Value ?? string.Empty;
			compare = compare.Trim();
			string version = match.Groups["version"].Value ?? string.Empty;
			version = version.Trim();

			string id = value;
			// The id group holds at least one character, but it can be all whitespace, which is
			// empty after Trim.
			if (string.IsNullOrEmpty(id))
			{
				throw new ArgumentException("Can not determine package identifier");
			}

			// Without a recognised operator, only the id is returned and any trailing text is
			// dropped.
			if (!string.IsNullOrEmpty(compare))
			{
				if (string.IsNullOrEmpty(version))
				{
					throw new ArgumentException("Missing version after \"" + compare + "\"");
				}
				// A comma is NuGet shorthand for a minimum version. "Foo, 1.2.3" becomes "Foo",
				// then the NewerThanOrEqual rule string, then "1.2.3".
				if (compare == ",")
				{
					id += GetCompareRuleString(VersionCompareRule.NewerThanOrEqual);
				}
				else
				{
					// Other operators are kept as written. "Foo == 1.0" becomes "Foo==1.0" once
					// the parts are trimmed.
					id += compare;
				}
				id += version;
			}

			return id;
		}

		/// <summary>
		/// id is any run without ',', '&lt;', '&gt;' or '='. The operator is optional, and version
		/// takes the rest of the text.
		/// </summary>
		protected static readonly Regex s_nugetParser = new Regex(@"(?<id>[^,<>=]+)\s*(?<compare>,|==|<=|>=|<|>)?\s*(?<version>.+)?");
	}
}
