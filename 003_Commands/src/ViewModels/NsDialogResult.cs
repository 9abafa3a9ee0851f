// The same declaration stands in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
namespace Commands.ViewModels
{
	enum NsDialogResult
	{
		Cancel,
		Append,
		Replace
	}
}
