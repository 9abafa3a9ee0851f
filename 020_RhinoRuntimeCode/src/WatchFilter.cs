/*
 * Flags for what is watched; Paths is zero, the value when no flag is set.
 */
using System;

namespace Rhino.Runtime.Code
{
	[Flags]
	public enum WatchFilter
	{
		Paths = 0,
		Contents = 0x01
	}
}
