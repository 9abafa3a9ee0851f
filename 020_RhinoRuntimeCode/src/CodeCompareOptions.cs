/*
 * Ways two codes can be compared, each serialized under a lowercase name.
 */
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
	public enum CodeCompareOptions
	{
		[EnumValueName("id")]
		Id = 0,
		[EnumValueName("uri")]
		Uri = 1,
		[EnumValueName("content")]
		Content = 2,
		[EnumValueName("full")]
		Full = 3,
	}
}
