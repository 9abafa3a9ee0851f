// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.PointDeviationCommand
{
	/// <summary>
	/// The first five members share names and values 0 to 4 with DeviationBand, so a cast between
	/// the two keeps the band. Unknown (5) has no match there.
	/// </summary>
	enum HairColor
	{
		Good,
		Low,
		Medium,
		High,
		Bad,
		Unknown
	}

}
