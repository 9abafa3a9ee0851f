#pragma warning disable
namespace System.Diagnostics.CodeAnalysis
{
	/// <summary>Specifies that an output will not be null even if the corresponding type allows it.</summary>
	[AttributeUsage(AttributeTargets.Field | AttributeTargets.Parameter | AttributeTargets.Property | AttributeTargets.ReturnValue, Inherited = false)]
	internal sealed class NotNullAttribute : Attribute
	{
	}
}
