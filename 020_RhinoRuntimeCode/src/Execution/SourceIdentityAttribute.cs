using System.Reflection;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Code.Execution;


/// <summary>
/// Represents an assembly attribute type to allow directly setting a <see cref="Guid"/> to
/// an encoded source code assembly.
/// </summary>
[AttributeUsage(AttributeTargets.Assembly, Inherited = false, AllowMultiple = false)]
[CompilerGenerated()]
public class SourceIdentityAttribute : Attribute
{
	public static bool TryGetSourceId(Assembly assembly, out Guid id)
	{
		id = default;
		var attribute = assembly.GetCustomAttribute<SourceIdentityAttribute>();
		if (attribute is not null)
		{
			id = attribute.Id;
			return true;
		}
		// Without the attribute, id stays default(Guid) and false is returned.
		return false;
	}

	public Guid Id { get; }

	public SourceIdentityAttribute(Guid id)
	{
		Id = id;
	}

	public SourceIdentityAttribute(string guid)
	{
		// A null string throws ArgumentNullException and a malformed one FormatException, as with
		// new Guid(string).
		Id = new(guid);
	}
}
