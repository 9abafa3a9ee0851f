namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represent a <see cref="Storage.IStorage"/> item that has been serialized
/// to a byte buffer.
/// </summary>
public class CompileResource
{
	/// <summary>
	/// Gets the name of serialized data.
	/// </summary>
	public string Name { get; }

	/// <summary>
	/// Gets the bytes of serialized data.
	/// </summary>
	public byte[] Bytes { get; }

	public CompileResource(string name, byte[] bytes)
	{
		Name = name;
		// Neither argument is checked, and the array is kept by reference rather than copied.
		Bytes = bytes;
	}
}
