using System.Reflection;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Describes <see cref="IPackage"/> details that are embedded within <see cref="Assembly"/> instances
	/// </summary>
	public abstract class EmbeddedPackage : EmbeddedResource
	{
		/// <summary>
		/// Gets the package identity
		/// </summary>
		public string Id { get; protected set; }
		/// <summary>
		/// Gets package version
		/// </summary>
		public PackageVersion Version { get; protected set; }
		/// <summary>
		/// Gets the title string
		/// </summary>
		public string Title { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the description string
		/// </summary>
		public string Description { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the authors string
		/// </summary>
		public string Authors { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the license string
		/// </summary>
		public string License { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the copyright string
		/// </summary>
		public string Copyright { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the tags string
		/// </summary>
		public string Tags { get; protected set; } = string.Empty;
		/// <summary>
		/// Gets the <see cref="TargetArchitecture"/>
		/// </summary>
		public TargetArchitecture Architecture { get; protected set; }
		/// <summary>
		/// Gets the <see cref="PackageAvailability"/>
		/// </summary>
		public PackageAvailability Availability { get; protected set; }

		/// <summary>
		/// Create new <see cref="EmbeddedPackage"/>
		/// </summary>
		/// <param name="id">Package identifier</param>
		/// <param name="assembly">Assembly that contains the embedded package</param>
		/// <param name="key">Resource key name</param>
		public EmbeddedPackage(string id, Assembly assembly, string key) : base(assembly, key) 
		{
			// The id is stored as given, with no validation.
			Id = id;
			// The version comes from the containing assembly, not from the package's own metadata,
			// so packages embedded in one assembly share a version.
			Version = new PackageVersion(assembly.GetName().Version);
		}
	}
}
