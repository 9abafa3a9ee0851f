/*
 * Stress-tests bitmap creation by rendering one SVG resource into 24 by 24 Eto bitmaps on a
 * background task until Escape is pressed or creation throws. Every bitmap is kept in a list, so
 * resources accumulate. Every hundredth bitmap logs the count and the process's GUI resource
 * count. The command returns Success at once while the task keeps running, and the Escape handler
 * is attached and removed on the UI thread.
 */
using Rhino;
using Rhino.UI;
using Rhino.Commands;
using Eto.Forms;
using Eto.Drawing;
using System.Threading.Tasks;
using System;
using System.Threading;
using System.Runtime.InteropServices;
using Rhino.Display;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestBitmapResourceCrashCommand : Rhino.Commands.Command
	{
		[DllImport("User32", EntryPoint = "GetGuiResources")]
		public static extern int GetGuiResources(IntPtr hProcess, int uiFlags);

		public override string EnglishName => "TestBitmapResourceCrash";

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			var resourceId = new Guid("f9d53c8e-2ce1-4c1d-9153-c4e79fa7081d");
			var adjustForDarkMode = false;
			var svg = ImageResources.SvgFromResourceId(resourceId, adjustForDarkMode);

			int counter = 0;
			var bitmaps = new System.Collections.Generic.List<Bitmap>();
			Task.Run(() =>
			{
				var cts = new CancellationTokenSource();
				EventHandler onEscape = (sender, e) =>
				{
					cts.Cancel();
				};
				var parallelOptions = new ParallelOptions { CancellationToken = cts.Token };
				Application.Instance.Invoke(() =>
				{
					RhinoApp.EscapeKeyPressed += onEscape;
				});
				try
				{
					// The upper bound is int.MaxValue, so in practice the loop ends only through
					// cancellation, which surfaces as an exception caught below.
					Parallel.For(0, int.MaxValue, parallelOptions, v =>
					{
						var img = ImageResources.CreateEtoBitmap(svg, 24, 24, adjustForDarkMode);
						lock (bitmaps)
						{
							bitmaps.Add(img);
							counter++;
							if (counter % 100 == 0)
							{
								Application.Instance.Invoke(() =>
								{
									var guiResources = GetGuiResources(System.Diagnostics.Process.GetCurrentProcess().Handle, 0);
									RhinoApp.WriteLine($"Bitmaps: {counter}, gdi objects: {guiResources}");
								});
							}
						}
					});
				}
				catch (Exception ex)
				{
					Application.Instance.Invoke(() =>
					{
						RhinoApp.WriteLine(ex.Message);
					});
				}
				finally
				{
					Application.Instance.Invoke(() =>
					{
						RhinoApp.EscapeKeyPressed -= onEscape;
					});
				}
			});
			return Result.Success;
		}
	}
}
