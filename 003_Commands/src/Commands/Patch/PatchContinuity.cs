// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.Patch
{
	enum PatchContinuity
	{
		/// <summary>
		/// No continuity set; below Internal.
		/// </summary>
		None = -2,
		/// <summary>
		/// Internal lies outside the 0 to 2 range used by the G levels.
		/// </summary>
		Internal = -1,
		G0 = 0,
		G1 = 1,
		G2 = 2
	}
}
