// The same declaration stands in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using Rhino;
using Rhino.Commands;

namespace Commands.UI.DocumentProperties
{
	interface IDocumentPropertiesPage
	{
		bool OnApply();
		void OnCancel();
		bool OnActivate(bool active);

		Result RunScript(RhinoDoc doc, RunMode mode);
	}
}
