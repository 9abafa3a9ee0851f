/*
 * Hidden command that sets the persisted CustomPdfSavePath application flag to on, off or its
 * opposite; the prompt describes this flag as defaulting the PDF save dialog to the model's path.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestSavePdfTo3dmPath : Command
	{
		public override string EnglishName => "TestSavePdfTo3dmPath";

		protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
		{
			GetOption go = new GetOption();

			go.SetCommandPrompt(Localization.LocalizeString("Default PDF save dialog to 3dm Path?", 1795));

			int iOn = go.AddOption(Localization.LocalizeString("On", 1796).ToString());
			int iOff = go.AddOption(Localization.LocalizeString("Off", 1797));
			int iMethodToggle = go.AddOption(Localization.LocalizeString("Toggle", 1799));

			go.Get();

			// A cancelled prompt leaves the setting unchanged.
			if (go.CommandResult() != Result.Success)
				return go.CommandResult();

			// An unset key reads as false, so a first Toggle stores true.
			bool currentValue = PersistentSettings.RhinoAppSettings.GetBool("CustomPdfSavePath", false);

			// Any option other than On or Off is treated as Toggle.
			if (go.OptionIndex() == iOn)
				PersistentSettings.RhinoAppSettings.SetBool("CustomPdfSavePath", true);
			else if (go.OptionIndex() == iOff)
				PersistentSettings.RhinoAppSettings.SetBool("CustomPdfSavePath", false);
			else 
				PersistentSettings.RhinoAppSettings.SetBool("CustomPdfSavePath", !currentValue);
			
			return Result.Success;
		}
	}
}
