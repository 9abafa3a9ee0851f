// The same declaration stands in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands
{
#nullable disable
	/// <summary>
	/// Enum that describes if the measurement lies in the good band, low band, medium band, high band or the bad band.
	/// </summary>
	enum DeviationBand
	{
		/// <summary>
		/// The deviation is good
		/// </summary>
		Good,

		/// <summary>
		/// The deviation is low
		/// </summary>
		Low,

		/// <summary>
		/// The deviation is medium
		/// </summary>
		Medium,

		/// <summary>
		/// The deviation is high
		/// </summary>
		High,

		/// <summary>
		/// The deviation is bad
		/// </summary>
		Bad
	}
#nullable restore
}
