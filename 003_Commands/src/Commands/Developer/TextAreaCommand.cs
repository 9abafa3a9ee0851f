/*
 * Registers a hidden developer command that keeps its instance in a static property. With an
 * active view, it shows the Eto test RichTextAreaSection in a modal 600 by 240 dialog with a 300
 * by 240 minimum and returns the dialog's result.
 */
using Eto.Forms;
using Eto.Test.Sections.Controls;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TextAreaCommand : Rhino.Commands.Command
	{
		public TextAreaCommand()
		{
			TheCommand = this;
		}

		public static TextAreaCommand TheCommand { get; private set; }

		public override string EnglishName
		{
			get { return Localization.LocalizeCommandOptionName("TextArea", 725); }
		}

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			var activeView = doc.Views.ActiveView;
			if (activeView == null)
				return Result.Failure;

			var content = new RichTextAreaSection();

			var dlg = new CommandDialog
			{
				Title = Localization.LocalizeString("TextArea Test", 724),
				Content = content,
				ClientSize = new Eto.Drawing.Size(600, 240),
				MinimumSize = new Eto.Drawing.Size(300, 240)
			};

			return dlg.ShowModal(RhinoEtoApp.MainWindow);
		}
	}
}
