using System;
using System.Text.RegularExpressions;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Describes a Python package specification
	/// </summary>
	public class PythonPackageSpec : PackageSpec
	{
		/// <summary>
		/// Normalize <paramref name="id"/> package identifier
		/// </summary>
		/// <param name="id">package identifier</param>
		/// <param name="extra">package extras output value</param>
		/// <returns>Normalized id</returns>
		public static string GetNormId(string id, out string extra)
		{
			// https://packaging.python.org/en/latest/specifications/name-normalization/#name-normalization
			// https://peps.python.org/pep-0685/
			extra = string.Empty;
			// The greedy match runs from the first '[' to the last ']'. "requests[security]" gives
			// the extra "[security]".
			Match match = s_extrasFinder.Match(id);
			if (match.Success)
			{
				extra = match.Groups["extra"].Value ?? string.Empty;
				// Removes every occurrence of the extra text from the id, not only the bracketed
				// suffix.
				id = id.Replace(extra, string.Empty);
			}
			// Runs of '-', '_' and '.' collapse to one '-', so "Foo__bar.baz" becomes
			// "Foo-bar-baz". Letter case is left as is.
			id = s_idNorm.Replace(id, "-");
			return id;
		}

		/// <summary>
		/// Gets a string value. 
		/// Indicates the package extra or empty string when absent.
		/// </summary>
		public string Extra { get; protected set; } = string.Empty;

		/// <summary>
		/// Data constructor.
		/// </summary>
		[Serialization.DataConstructor]
		protected PythonPackageSpec() { }

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="spec">Package specification</param>
		/// <remarks>
		/// The package can accept <paramref name="spec"/> of:
		/// <para><c>packageId</c></para>
		/// <para><c>packageId==version</c></para>
		/// <para><c>packageId~=version</c></para>
		/// <para><c>packageId&gt;=version</c></para>
		/// <para><c>packageId&lt;=version</c></para>
		/// <para><c>packageId&gt;version</c></para>
		/// <para><c>packageId&lt;version</c></para>
		/// </remarks>
		public PythonPackageSpec(string spec) : base(spec) 
		{
			// The base constructor stores the id with any extras still attached. The extra is
			// split off and the id normalized only afterwards.
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package id</param>
		/// <param name="version">Version spec</param>
		public PythonPackageSpec(string id, string version) : base(id, version) 
		{
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package id</param>
		/// <param name="version">Version spec</param>
		/// <param name="compareRule">Version comparison rule</param>
		public PythonPackageSpec(string id, string version, VersionCompareRule compareRule) : base(id, version, compareRule) 
		{
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package id</param>
		/// <param name="version">Version spec</param>
		public PythonPackageSpec(string id, PackageVersionSpec version) : base(id, version) 
		{
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="id">Package id</param>
		/// <param name="version">Version spec</param>
		/// <param name="compareRule">Version comparison rule</param>
		public PythonPackageSpec(string id, PackageVersionSpec version, VersionCompareRule compareRule) : base(id, version, compareRule) 
		{
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="spec">package spec instance</param>
		public PythonPackageSpec(PythonPackageSpec spec) : base(spec) 
		{
			// The source id is already normalized and split, so only Extra needs copying.
			Extra = spec.Extra;
		}

		/// <summary>
		/// Create new <see cref="PythonPackageSpec"/> instance
		/// </summary>
		/// <param name="spec">spec to copy</param>
		public PythonPackageSpec(PackageSpec spec) : base(spec) 
		{
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Package spec string
		/// </summary>
		public override string ToPackageSpecString()
		{
			string text = base.ToPackageSpecString();
			if (string.IsNullOrEmpty(Extra)) return text;
			// Extra is appended after every occurrence of Id in the base text. If the base gives
			// "foo>=1.0" and Extra is "[x]", the result is "foo[x]>=1.0".
			return text.Replace(Id, Id + Extra);
		}

		/// <summary>
		/// Package string
		/// </summary>
		public override string ToPackageString()
		{
			string text = base.ToPackageString();
			if (string.IsNullOrEmpty(Extra)) return text;
			return text.Replace(Id, Id + Extra);
		}

		/// <summary>
		/// De-serialize from binary stream via <paramref name="reader"/>
		/// </summary>
		/// <param name="reader">Binary reader</param>
		public override void Read(Serialization.IReader reader)
		{
			base.Read(reader);
			// Extra is recovered only from the id restored by base.Read. If that id has no
			// bracketed part, Extra becomes empty.
			Id = GetNormId(Id, out string extra);
			Extra = extra;
		}

		/// <summary>
		/// Separator characters treated as equivalent in package names.
		/// </summary>
		protected static readonly Regex s_idNorm = new Regex("[-_.]+");
		/// <summary>
		/// Captures one bracketed extras group, brackets included.
		/// </summary>
		protected static readonly Regex s_extrasFinder = new Regex(@"(?<extra>\[.*\])");
	}
}
