/*
 * Hidden command that opens a resizable modal dialog showing a read-only report of each screen's
 * bounds, working area, pixel size and scale, followed by the saved window positions for the
 * plug-in owning the "Commands" assembly. The report is built once before the dialog opens; Copy
 * All and Save As act on the text area's current text, and Close dismisses the dialog. The report
 * comes from GatherScreenInfo, which calls ExtractWindowPositions, which walks the window-position
 * settings tree through GetWindowPositions.
 */
using Eto.Drawing;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Runtime;
using Rhino.UI;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Commands.Commands
{
    [CommandStyle(Style.Hidden)]
    public class TestSystemScreenInfoCommand : Command
    {
        public override string EnglishName => "TestSystemScreenInfo";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var dlg = new Dialog
                          {
                              Title = "Rhino Screen Information",
                              Resizable = true
                          };
            // The utility window style is applied only when running on Windows.
            if (HostUtils.RunningOnWindows)
                dlg.WindowStyle = WindowStyle.Utility;

            var textArea = new TextArea
            {
                ReadOnly = true,
                Size = new Size(400, 400),
                Wrap = false
            };

            // Captured once; the text is not refreshed while the dialog stays open.
            textArea.Text = GatherScreenInfo();

            var copyButton = new Button { Text = "Copy &All" };
            copyButton.Click += (sender, e) =>
                                    {
                                        var clipboard = new Clipboard();
                                        // Setting Text places the whole report on the system
                                        // clipboard.
                                        clipboard.Text = textArea.Text;
                                    };

            var saveButton = new Button { Text = "Save As..." };
            saveButton.Click += (sender, e) =>
                                    {
                                        var fileName = "RhinoSystemScreenInfo.txt";
                                        var saveDialog = new SaveFileDialog
                                        {
                                            Filters = { new FileFilter("Text Files", ".txt") },
                                            FileName = fileName
                                        };
                                        // Writes only when the user confirms; File.WriteAllText
                                        // replaces any existing file at the chosen path.
                                        if (saveDialog.ShowDialog(dlg) == DialogResult.Ok)
                                        {
                                            File.WriteAllText(saveDialog.FileName, textArea.Text);
                                        }
                                    };
            // The button label follows the platform convention, Done on macOS and Close elsewhere.
            var closeButton = new Button { Text = HostUtils.RunningOnOSX ? "Done" : "Close" };
            closeButton.Click += (sender, e) => dlg.Close();
            
            var layout = new DynamicLayout
            {
                DefaultSpacing = new Size(5, 5),
                Padding = 10
            };
            layout.Add(textArea);
            // The leading null acts as a spacer, pushing the three buttons to the right edge.
            layout.AddSeparateRow(null, copyButton, saveButton, closeButton);

            // Binding the close button as AbortButton lets Escape dismiss the dialog too.
            dlg.AbortButton = closeButton;
            dlg.Content = layout;
            dlg.ShowModal(RhinoEtoApp.MainWindow);

            return Result.Success;
        }

        private string GatherScreenInfo()
        {
            var sb = new StringBuilder();
            sb.AppendLine("Screen Information:");
            var screens = Screen.Screens.ToArray();
            // Screens are numbered from zero in the report, in the order Screen.Screens returns
            // them.
            for (int i=0; i < screens.Length; i++)
            {
                var screen = screens[i];
                sb.AppendLine($"\tScreen {i}");
                sb.AppendLine($"\t\tIsPrimary: {screen.IsPrimary}");
                sb.AppendLine($"\t\tBounds: {screen.Bounds}");
                sb.AppendLine($"\t\tWorkingArea: {screen.WorkingArea}");
                sb.AppendLine($"\t\tLogicalPixelSize: {screen.LogicalPixelSize}");
                sb.AppendLine($"\t\tScale: {screen.Scale}");
                sb.AppendLine();
            }

            // The assembly is loaded by its simple name, and that name appears in the
            // window-positions heading.
            var assembly = Assembly.Load(new AssemblyName("Commands"));
            ExtractWindowPositions(sb, assembly);

            return sb.ToString();
        }

        private void ExtractWindowPositions(StringBuilder sb, Assembly assembly)
        {
            sb.AppendLine();
            sb.AppendLine($"Window Positions ({assembly.GetName().Name}):");
            foreach (var pos in GetWindowPositions(assembly))
            {
                sb.AppendLine($"\t{pos.Key}:");
                var settings = pos.Settings;
                foreach (var key in settings.Keys)
                {
                    // Only keys with a known setting type are listed; a value that cannot be read
                    // as a string prints as "<unknown>".
                    if (settings.TryGetSettingType(key, out var type))
                    {
                        sb.Append($"\t\t{key}: ");
                        if (settings.TryGetString(key, out var str))
                        {
                            sb.Append(str);
                        }
                        else
                        {
                            sb.Append("<unknown>");
                        }
                        sb.AppendLine();
                    }
                }
            }
        }

        /// <summary>
        /// Pairs a child key of the "window-positions" node with that child's settings.
        /// </summary>
        struct WindowPositionInfo
        {
            public string Key;
            public PersistentSettings Settings;
        }

        /// <summary>
        /// Lazy iterator that yields nothing when no plug-in is found for the assembly or its
        /// settings lack a "window-positions" child, and otherwise one entry per child key.
        /// </summary>
        IEnumerable<WindowPositionInfo> GetWindowPositions(Assembly assembly)
        {
            var plugin = PlugIn.Find(assembly);
            if (plugin == null)
                yield break;

            var window_pos = plugin.WindowPositionSettings;
            if (!window_pos.TryGetChild("window-positions", out PersistentSettings windowPositions))
                yield break;

            var window_positions = windowPositions.ChildKeys;

            foreach (var key in window_positions)
            {
                yield return new WindowPositionInfo
                             {
                                 Key = key,
                                 Settings = windowPositions.GetChild(key)
                             };
            }
        }
    }
}
