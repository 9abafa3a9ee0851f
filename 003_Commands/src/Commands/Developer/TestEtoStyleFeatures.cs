/*
 * Opens a selection of Eto style feature flags under the given title and returns that call's
 * result as the command result.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Runtime.EtoStyles;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestEtoStyleFeatures : Rhino.Commands.Command
	{
		// <style class="command">Command to test EtoStyleFeatures.</style>
		public override string EnglishName => "TestEtoStyleFeatures";

		protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
		{
			return FeatureSettings.SelectFlagsEnum("Toggle Eto Style Features");
		}

	}
}
