using System.Reflection;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents an assembly attribute type to allow directly setting a friendly name to
/// a method encoded in frames (<see cref="ExecFrameId"/>).
/// </summary>
[AttributeUsage(AttributeTargets.Method, Inherited = false, AllowMultiple = false)]
[CompilerGenerated()]
public sealed class SourceFrameAttribute : Attribute
{
	public static bool TryGetFrameName(System.Reflection.MethodBase methodBase, out string name)
	{
		name = default;
		// Inherited is false, so only an attribute on this exact method is found, not one on an
		// overridden base method.
		var attribute = methodBase.GetCustomAttribute<SourceFrameAttribute>();
		if (attribute is not null)
		{
			name = attribute.Name;
			// Returns true even when the stored Name is null.
			return true;
		}
		return false;
	}

	public string Name { get; }

	public SourceFrameAttribute(string name)
	{
		Name = name;
	}
}
