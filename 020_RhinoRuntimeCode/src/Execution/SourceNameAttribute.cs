using System.Reflection;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents an assembly attribute type to allow directly setting a friendly name to
/// an encoded source code assembly.
/// </summary>
[AttributeUsage(AttributeTargets.Assembly, Inherited = false, AllowMultiple = false)]
[CompilerGenerated()]
public sealed class SourceNameAttribute : Attribute
{
	public static bool TryGetSourceName(Assembly assembly, out string name)
	{
		// Without the attribute, name stays null.
		name = default;
		var attribute = assembly.GetCustomAttribute<SourceNameAttribute>();
		if (attribute is not null)
		{
			name = attribute.Name;
			// Returns true even when the stored Name is null or empty.
			return true;
		}
		return false;
	}

	public string Name { get; }

	public SourceNameAttribute(string name)
	{
		Name = name;
	}
}
