/*
 * Shows a status bar progress meter from 0 to 200 and advances it once every 100 ms, about 20
 * seconds in all, then hides it.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using System.Threading;
using Eto.Forms;
using Rhino.Input;
using Eto.Drawing;
using Rhino.UI;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestProgressMeter : Rhino.Commands.Command
	{
		public override string EnglishName { get { return "TestProgressMeter"; } }

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			Rhino.UI.StatusBar.ShowProgressMeter(doc.RuntimeSerialNumber, 0, 200, "Updating", true, true);

			for (int i = 0; i < 200; ++i)
			{
				Thread.Sleep(100);
				// Holding Shift ends the loop early; the meter is still hidden afterwards.
				if (Keyboard.Modifiers.HasFlag(Keys.Shift))
				{
					break;
				}
				// Processes pending UI events so the meter can repaint during the loop.
				Application.Instance.RunIteration();
				Rhino.UI.StatusBar.UpdateProgressMeter(i, true);
			}
			Rhino.UI.StatusBar.HideProgressMeter(doc.RuntimeSerialNumber);
			return Result.Success;
		}
	}
}
