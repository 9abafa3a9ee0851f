// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.ViewCaptureCommand
{
	/// <summary>
	/// Values follow declaration order, so inserting a member renumbers every member after it.
	/// </summary>
	enum Resolutions
	{
		Viewport,
		Custom,
		R640X480,
		R800X600,
		R1024X768,
		R1280X960,
		R1600X1200,
		R2048X1536,
		R2560X1920,
		R3200X2400,
		R852X480,
		R1280X720,
		R1366X768,
		R1920X1080
	}

	enum SizeUnit
	{
		Pixels,
		Inches,
		Millimeters,
		Centimeters
	}
}
