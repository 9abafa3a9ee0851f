// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.FilletEdge
{
	internal interface IRadiusTether
	{
		double Radius { get; set; }
	}

}
