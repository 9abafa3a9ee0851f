// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.Commands.ImportExportSettings
{
	interface IOptionBundle
	{
		string Name { get; set; }
		string Tooltip { get; set; }
		bool Checked { get; }

	}
}
