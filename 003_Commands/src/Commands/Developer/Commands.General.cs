/*
 * Defines three hidden developer test commands: one exports the document as ASCII STL to a file
 * chosen in a save dialog, one prints a raster capture of the active view to one named printer,
 * and one writes the Mono runtime build info on macOS. Each returns Success unless the save dialog
 * is dismissed.
 */
using System;
using System.Drawing;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.FileIO;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Runtime;
using Command = Rhino.Commands.Command;
using SaveFileDialog = Eto.Forms.SaveFileDialog;
using DialogResult = Eto.Forms.DialogResult;


namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestExportStl : Command
	{
		public override string EnglishName { get { return "TestExportStl"; } }

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			var dlg = new SaveFileDialog { FileName = "exported.stl" };
			// Dismissing the dialog returns Cancel before anything is written.
			if (dlg.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
				return Result.Cancel;

			var write_opts = new FileStlWriteOptions();
			write_opts.BinaryFile = false;
			// Export takes its options as a dictionary, so the STL options are converted first.
			var dict = write_opts.ToDictionary();
			doc.Export(dlg.FileName, dict);
			return Result.Success;
		}
	}

	[CommandStyle(Style.Hidden)]
	public class TestRhinoCommonPrinting : Command
	{
		public override string EnglishName { get { return "TestRhinoCommonPrinting"; } }

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			RhinoView view = doc.Views.ActiveView;
			if (view != null)
			{
				// 3300 by 2550 pixels at 300 dpi gives an 11 by 8.5 inch landscape page.
				var capture_settings = new ViewCaptureSettings(view, new Size(3300, 2550), 300);
				capture_settings.RasterMode = true;

				var names = HostUtils.GetPrinterNames();
				foreach (string name in names)
				{
					// If no printer name matches, nothing is printed, yet the command still
					// reports Success.
					if (name.Equals("Microsoft Print to PDF", StringComparison.OrdinalIgnoreCase))
					{
						ViewCapture.SendToPrinter(name, new ViewCaptureSettings[] { capture_settings });
						break;
					}
				}
			}
			return Result.Success;
		}
	}

	[CommandStyle(Style.Hidden)]
	public class TestMonoVersion : Command
	{
		/// <summary>
		/// The entry point is looked up in the running process itself, so it is only called on
		/// macOS.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("__Internal", EntryPoint = "mono_get_runtime_build_info")]
		public static extern string GetMonoVersion();

		public override string EnglishName { get { return "TestMonoVersion"; } }

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			if (HostUtils.RunningOnOSX)
				RhinoApp.WriteLine(GetMonoVersion());
			else
				RhinoApp.WriteLine("Not running on Mac");
			return Result.Success;
		}
	}
}
