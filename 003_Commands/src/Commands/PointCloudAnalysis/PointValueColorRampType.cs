// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.PointCloudAnalysis
{
	public enum PointValueColorRampType
	{
		BlueGreenYellowRed,

		BlueWhiteRed,

		BrownYellow,

		Cividis,

		Dip,

		DipDirection,

		Grayscale,

		Hsv,

		HighContrast,

		Intensity
	}
}
