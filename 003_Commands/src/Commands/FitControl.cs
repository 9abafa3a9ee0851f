// The same declaration stands in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands
{
	enum FitControl
	{
		Measure,
		Degree,
		CreateBeziers,
		MeetCurve,
		PullFit,
		DeleteInput,
		ShowGrips,
		EditKnots,
		Midpoints,
		AddKnots,
		Undo
	}
}
