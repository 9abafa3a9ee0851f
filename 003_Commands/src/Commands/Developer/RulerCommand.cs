/*
 * Registers a hidden developer command that keeps its instance in a static property. When a view
 * is active, it opens a modal 300 by 240 dialog holding a WrapPanel over a new TextWrapViewModel
 * and returns the dialog's result. Without an active view it fails before building anything.
 */
using Commands.UI;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Forms;
using Commands.ViewModels;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class RulerCommand : Rhino.Commands.Command
	{
		public RulerCommand()
		{
			TheCommand = this;
		}

		public static RulerCommand TheCommand { get; private set; }

		public override string EnglishName
		{
			get { return Localization.LocalizeCommandOptionName("Ruler", 733); }
		}

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			var activeView = doc.Views.ActiveView;
			if (activeView == null)
				return Result.Failure;

			var tvm = new TextWrapViewModel();
			var content = new WrapPanel(tvm);

			var dlg = new CommandDialog
			{
				Title = Localization.LocalizeString("Ruler Test", 735),
				Content = content,
				ClientSize = new Eto.Drawing.Size(300, 240),
				MinimumSize = new Eto.Drawing.Size(300, 240)
			};

			return dlg.ShowModal(RhinoEtoApp.MainWindow);
		}
	}
}
