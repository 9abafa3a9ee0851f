namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a collection of convertible <see cref="Code"/> input parameters.
/// </summary>
public sealed class ContextParams : ParamValueSet
{
	/// <summary>
	/// Creates a new instance of <see cref="ContextParams"/>
	/// </summary>
	/// <param name="direction"></param>
	public ContextParams( ConvertDirection direction ) : base( direction )
	{
	}

	/// <summary>
	/// Creates a new instance of <see cref="ContextParams"/>
	/// </summary>
	/// <param name="contextParams"></param>
	public ContextParams( ContextParams contextParams ) : base( contextParams )
	{
	}
}
