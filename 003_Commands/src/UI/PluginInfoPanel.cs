/*
 * Builds an Eto panel that shows one Rhino plug-in's name, publisher, version, icon, description,
 * commands and file types, and opens a modal properties dialog with more detail. Most panel
 * controls are bound to a PluginInformation data context. The command list is filled separately by
 * Refresh from the PluginInfo property, so callers set PluginInfo and then call Refresh. The
 * properties dialog is assembled by several builder methods that read PluginInfo, and its link
 * buttons run ICommand properties created at the start of the constructor. Those commands open web
 * pages or mail through the shell, copy the plug-in id to the clipboard, or reveal the plug-in
 * file in Explorer or Finder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Input;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using RhinoIcons = Rhino.Resources.Assets.Rhino.Eto.Icons;

namespace Commands.UI
{
    /// <summary>
    /// The layout is built once in the constructor and not rebuilt; the shown plug-in changes
    /// through the data context bindings and through PluginInfo followed by Refresh.
    /// </summary>
    class PluginInfoPanel : Panel
    {
        /// <summary>
        /// Command list with no binding: it shows only what Refresh adds from
        /// PluginInfo.CommandList, and SelectCommand searches its items.
        /// </summary>
        readonly ListBox m_lst_commands;
        /// <summary>
        /// Localized suffix printed after a value copied to the clipboard by the GUID and registry
        /// path handlers; it is loaded once here.
        /// </summary>
        readonly string m_cliptext;

        public PluginInfoPanel()
        {
            m_cliptext = Localization.LocalizeString("was successfully copied to clipboard", 1367);

            // Creates the ICommand properties before anything else, because the dialog builders
            // read them when they construct each LinkButton; a null property would leave that
            // button without a command.
            PropertiesDialogButtonHandlers();

            var plugin_label = new Label
            {
                Font = EtoFonts.BoldHeadingFont,
                TextAlignment = TextAlignment.Center,
                Wrap = WrapMode.Word
            };
            // Bindings take their values from a PluginInformation data context, so these controls
            // show no plug-in data until one is assigned to this panel or inherited from a parent.
            plugin_label.BindDataContext(c => c.Text, (PluginInformation m) => m.Name);
            // Double-clicking the name, like double-clicking the icon, reveals the plug-in file;
            // that handler reads PluginInfo, not the data context.
            plugin_label.MouseDoubleClick += (sender, args) => MenuOpenContainingFolder_Click();

            var organization_label = new Label { Font = EtoFonts.NormalFont, Wrap = WrapMode.Word, TextAlignment = TextAlignment.Center };
            organization_label.BindDataContext(c => c.Text, (PluginInformation m) => m.Organization);
            var version_label = new Label { TextAlignment = TextAlignment.Center };
            version_label.BindDataContext(c => c.Text, (PluginInformation m) => m.Version);
            // The localized text set here is only the starting value; the binding below replaces
            // it with PackageManagerText once a data context is present.
            var label = new Label { Text = Localization.LocalizeString("Installed by Package Manager", 2200) };
            label.BindDataContext(c => c.Text, (PluginInformation m) => m.PackageManagerText);
            label.TextColor = Colors.DarkGreen;
            label.TextAlignment = TextAlignment.Center;
            label.VerticalAlignment = VerticalAlignment.Center;

            // Name, organization, version and package-manager lines stack vertically and sit under
            // the icon in the columns table below.
            var layout = new TableLayout
            {
                Padding = new Padding(2, 2),
                Spacing = new Size(4, 4),
                Rows =
                {
                    new TableRow(plugin_label),
                    new TableRow(organization_label),
                    new TableRow(version_label),
                    new TableRow(label)
                }
            };

            var icon = new ImageView();
            // Binds the double-resolution icon from the model.
            icon.BindDataContext(c => c.Image, (PluginInformation m) => m.IconImage2X);
            icon.MouseDoubleClick += (sender, args) => MenuOpenContainingFolder_Click();

            var columns = new TableLayout
            {
                Padding = new Padding(2, 4),
                Spacing = new Size(4,4),
                Rows =
                {
                    new TableRow(new TableCell(icon)),
                    new TableRow(layout)
                }
            };

            // Read-only area for the bound description; its background is copied from the header
            // table so the two match.
            var description_text_box = new TextArea { ReadOnly = true };
            description_text_box.BindDataContext(c => c.Text, (PluginInformation m) => m.Info.Description);
            description_text_box.BackgroundColor = columns.BackgroundColor;

            // layout_border is never placed in the content; it is created so the two list boxes
            // below can copy its background color.
            var layout_border = new Panel { Padding = new Padding(5, 5), Content = new TableLayout {Spacing = new Size(4,4)} };

            // TryGet looks up built-in Rhino icons by resource id; these appear beside the
            // Commands and File Types headings.
            var command_icon = RhinoIcons.TryGet(ResourceIds.CommandsPng);
            var type_icon = RhinoIcons.TryGet(ResourceIds.ImportPng);

            m_lst_commands = new ListBox
            {
                BackgroundColor = layout_border.BackgroundColor
            };
            var type_listbox = new ListBox
            {
                BackgroundColor = layout_border.BackgroundColor
            };
            // File types come straight from the bound model, unlike the command list, which
            // Refresh fills.
            type_listbox.BindDataContext(c => c.DataStore, (PluginInformation m) => m.FileTypeDescriptionsList);

            // On macOS the description and the two lists get fixed heights of 50, 100 and 80 in
            // addition to row scaling.
            if (HostUtils.RunningOnOSX)
            {
                description_text_box.Height = 50;
                m_lst_commands.Height = 100;
                type_listbox.Height = 80;
            }

            // Heading row for the command list: icon cell followed by a left-aligned localized
            // label.
            var plugin_info_layout = new TableLayout
            {
                Spacing = new Size(4, 4),
                Padding = new Padding(0, 4, 0, 0),
                Rows =
                {
                    new TableRow(
                        new TableCell(command_icon),
                        new TableCell(new Label { Text = Localization.LocalizeString("Commands", 1359), VerticalAlignment = VerticalAlignment.Center, TextAlignment = TextAlignment.Left})
                        )
                }
            };

            // Wrapping the list in a row with ScaleHeight lets the command list grow with the
            // panel.
            var commands_table = new TableLayout
            {
                Rows = {new TableRow(new TableCell(m_lst_commands)) {ScaleHeight = true}}
            };

            var commands_list_layout = new TableLayout
            {
                Spacing = new Size(4, 4),
                Rows =
                {
                    plugin_info_layout,
                    new TableRow(new TableCell(commands_table)) {ScaleHeight = true}
                }
            };

            // Opens the same properties dialog as ShowPluginPropertiesDialog.
            var details_button = new LinkButton { Text = Localization.LocalizeString("details", 1561), Font = EtoFonts.NormalFont };
            details_button.Click += M_btn_properties_Click;

            // Rows from top: description heading, description text, commands section, file types
            // section, then the details link; the three middle rows have ScaleHeight, so extra
            // height is shared among them.
            var commands_layout = new TableLayout
            {
                Padding = new Padding(5),
                Spacing = new Size(0, 4),
                Rows =
                {
                    new TableRow(new TableCell(new Label { Text = Localization.LocalizeString("Description:", 1477), TextAlignment = TextAlignment.Left})),
                    new TableRow{ Cells = {new TableCell(description_text_box)}, ScaleHeight = true},
                    new TableRow {Cells = {new TableCell(commands_list_layout, true)}, ScaleHeight = true},
                    new TableRow
                    {
                        Cells =
                        {
                            new TableCell(new TableLayout
                            {
                                Spacing = new Size(4, 4),
                                Rows =
                                {
                                    new TableLayout
                                    {
                                        Spacing = new Size(4, 4),
                                        Padding = new Padding(0, 4, 0, 0),
                                        Rows =
                                        {
                                            new TableRow(
                                                new TableCell(type_icon),
                                                new TableCell(new Label { Text = Localization.LocalizeString("File Types", 1360), VerticalAlignment = VerticalAlignment.Center, TextAlignment = TextAlignment.Left})
                                                )
                                        }
                                    },
                                    new TableLayout
                                    {
                                        Rows =
                                        {
                                            new TableRow(new TableCell(type_listbox)) {ScaleHeight = true}
                                        }
                                    }
                                }
                            }, true)
                        },
                        ScaleHeight = true
                    },

                    details_button //properties button
                }
            };

            // Header columns, a divider, then the body row, which alone takes extra height.
            var main_layout = new TableLayout
            {
                Rows = {new TableRow(columns), new TableRow(new TableCell(new Divider(), true)), new TableRow { Cells = { new TableCell(commands_layout)}, ScaleHeight = true }}
            };

            Content = main_layout;

            // On macOS the panel height is fixed at 600, and a Label style is added that sets left
            // text alignment, unlike the centered alignment given to the header labels above.
            if (HostUtils.RunningOnOSX)
            {
                Height = 600;
                Styles.Add<Label>(null, l => l.TextAlignment = TextAlignment.Left);
            }
        }

        /// <summary>
        /// Set by the owner and read by Refresh, the properties dialog and the link handlers. It is
        /// separate from the data context, so both must describe the same plug-in for the panel and
        /// the dialog to agree.
        /// </summary>
        public PluginInformation PluginInfo { private get; set; }

        /// <summary>
        /// Rebuilds the command list from PluginInfo.CommandList; with no PluginInfo the list is
        /// left empty.
        /// </summary>
        public void Refresh()
        {
            m_lst_commands.Items.Clear();
            if (PluginInfo == null)
                return;
            m_lst_commands.Items.Clear();
            foreach (var command in PluginInfo.CommandList)
                m_lst_commands.Items.Add(command);
        }

        /// <summary>
        /// Selects the first item whose text equals the command, ignoring case under the invariant
        /// culture, so "line" selects an item "Line"; with no match the current selection is kept.
        /// </summary>
        public void SelectCommand(string command)
        {
            var item = m_lst_commands.Items.FirstOrDefault(x =>
                string.Equals(x.Text, command, StringComparison.InvariantCultureIgnoreCase));
            if (item != null)
                m_lst_commands.SelectedValue = item;
        }

        /// <summary>
        /// Click handler of the details link in the panel.
        /// </summary>
        void M_btn_properties_Click(object sender, EventArgs e)
        {
            ShowPluginPropertiesDialog();
        }

        /// <summary>
        /// Shows a modal, non-resizable 558 by 700 properties dialog for PluginInfo; with no
        /// PluginInfo nothing is shown.
        /// </summary>
        public void ShowPluginPropertiesDialog()
        {
            if (PluginInfo == null)
                return;

            var plugin = PluginInfo;

            // The main window's logical pixel size scales the requested icon, and 1 is used when
            // there is no main window. For example, a scale of 2 requests a 150 by 150 pixel icon,
            // while the fallback resource icon stays 75 by 75.
            var logicalSize = RhinoEtoApp.MainWindow?.LogicalPixelSize ?? 1;
            var size = (int) Math.Round(75 * logicalSize);
            var img_plugin = plugin.Info.Icon(new System.Drawing.Size(size, size));
            var icon = RhinoIcons.TryGet(ResourceIds.RhpFile75pxPng, new Size(75, 75));
            // When the plug-in supplies its own icon it replaces the fallback, wrapped in an Eto
            // Icon whose scale is the same logical pixel size, so it still shows at 75 logical
            // pixels.
            if (img_plugin != null)
            {
                var bmp = img_plugin.ToEto();
                icon = new Icon(logicalSize, bmp);
            }

            // Four rows: header with icon and load time, publisher contact and description,
            // commands and file types, then technical information.
            var properties = new CommandDialog
            {
                Title = Localization.LocalizeString("Plug-in Properties", 1348),
                Buttons = CommandDialog.ShowButtons.OK,
                Size = new Size(558, 700),
                MinimumSize = new Size(558, 700),
                Resizable = false,
                ShowHelpButton = false,
                Content = new TableLayout
                {
                    Rows =
                    {
                        new TableRow(PropertiesHeaderStackLayout(ref icon, ref plugin)),
                        new TableRow(PropertiesContactInfoScrollable(ref plugin)),
                        new TableRow(PropertiesCommandsAndFileTypesStackLayout(ref plugin)),
                        new TableRow(PropertiesTechnicalInfo(ref plugin))
                    }
                }
            };
            // ShowModal blocks until the dialog closes; the main window is the owner when there is
            // one.
            properties.ShowModal(RhinoEtoApp.MainWindow);
        }

        /// <summary>
        /// Builds the dialog header: the icon, then a vertical stack with the name, the version
        /// beside the plug-in type, and the load time text.
        /// </summary>
        StackLayout PropertiesHeaderStackLayout(ref Icon imgPlugin, ref PluginInformation plug)
        {
            // Horizontal row that starts with the icon; the text stack is appended after it.
            var stackLayout = new StackLayout
            {
                Padding = new Padding(0, 10),
                Orientation = Orientation.Horizontal,
                Spacing = 4,
                HorizontalContentAlignment = HorizontalAlignment.Left,
                Items = {imgPlugin}
            };

            stackLayout.Items.Add(new StackLayout
            {
                Orientation = Orientation.Vertical,
                Padding = new Padding(10, 0),
                Spacing = 4,
                Items =
                {
                    new Label {Text = plug.Name, Font = EtoFonts.HeadingFont},
                    new StackLayout
                    {
                        Padding = new Padding(0, 4),
                        Orientation = Orientation.Horizontal,
                        Spacing = 35,
                        Items =
                        {
                            new Label {Text = Localization.LocalizeString("Version: ", 1349) + plug.Info.Version},
                            new StackLayout
                            {
                                Orientation = Orientation.Horizontal,
                                Padding = 0,
                                Spacing = 4,
                                Items =
                                {
                                    new StackLayoutItem(PluginInfo.IconTypeImage, VerticalAlignment.Bottom),
                                    new StackLayoutItem(string.Format("{0} {1}", plug.Type, Localization.LocalizeString("Plug-in", 1350)), VerticalAlignment.Top)
                                }
                            }
                        }
                    },
                    new Label {Text = Localization.LocalizeString("Load Time: ", 1351) + PluginLoadTimeToString(plug.Info.PlugInLoadTime)}
                }
            });

            return stackLayout;
        }

        /// <summary>
        /// Places publisher information and description side by side with an empty middle cell
        /// between them; neither outer cell scales its width.
        /// </summary>
        TableLayout PropertiesContactInfoScrollable(ref PluginInformation plug)
        {
            var layout = new TableLayout();
            var inner_layout = new TableLayout();
            inner_layout.Rows.Add(new TableRow(new TableCell(PublisherInfo(ref plug), false), new TableCell(), new TableCell(Description(ref plug), false)));

            // On macOS the pair sits in an untitled group box with 20-pixel padding; elsewhere it
            // sits in a Scrollable with a line border.
            if (HostUtils.RunningOnOSX)
            {
                var group_box = new GroupBox { Padding = new Padding(20, 20), Content = inner_layout};
                group_box.Text = string.Empty;
                layout.Rows.Add(new TableRow(group_box));
            }
            else
            {
                var scroller = new Scrollable
                {
                    Padding = new Padding(0, 10), Border = BorderType.Line,
                    Content = inner_layout
                };
                layout.Rows.Add(new TableRow(scroller));
            }

            return layout;
        }

        /// <summary>
        /// Description block for the dialog: a heading and a read-only text area filled once from
        /// Info.Description rather than bound.
        /// </summary>
        private static Panel Description(ref PluginInformation plug)
        {
            var txtbx_description = new TextArea {ReadOnly = true, Text = plug.Info.Description};
            var panel = new Panel {Padding = new Padding(5, 5) };
            var layout = new TableLayout
            {
                Spacing = new Size(4,4),
                Rows =
                {
                    new TableRow(new TableCell(new Label { Text = Localization.LocalizeString("Description:", 1477), TextAlignment = TextAlignment.Left})),
                    new TableRow {Cells = {new TableCell(txtbx_description)}},
                }
            };

            panel.Content = layout;
            // Reads the panel's background color only after the panel exists, so the text area
            // matches it.
            txtbx_description.BackgroundColor = panel.BackgroundColor;
            return panel;
        }

        /// <summary>
        /// Builds the publisher table. Website and update URLs longer than 35 characters are cut to
        /// 35 characters plus an ellipsis, so a 40-character URL shows as 38 characters, while each
        /// tooltip still carries the full address.
        /// </summary>
        Panel PublisherInfo(ref PluginInformation plug)
        {
            var webshort = plug.Info.WebSite;
            if (webshort?.Length > 35) if (webshort != null) webshort = webshort.Substring(0, 35) + "...";
            var upurlshort = plug.Info.UpdateUrl;
            if (upurlshort?.Length > 35) if (upurlshort != null) upurlshort = upurlshort.Substring(0, 35) + "...";
            var org = plug.Info.Organization;

            var panel = new Panel
            {
                Content = new StackLayout
                {
                    HorizontalContentAlignment = HorizontalAlignment.Stretch,
                    Items =
                    {
                        new TableLayout
                        {
                            // Fixed width of 300, with right-aligned captions and left-aligned
                            // values; the empty TableRow entries add vertical gaps between groups.
                            Padding = new Padding(10,5),
                            Spacing = new Size(4,4),
                            Width = 300,
                            Rows =
                            {
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Publisher:", 1352), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new Label{Text = plug.Info.Organization.Replace("&", "&&"), TextAlignment = TextAlignment.Left})),
                                new TableRow(),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Address:", 1353), TextAlignment = TextAlignment.Right, VerticalAlignment = VerticalAlignment.Top}, false),
                                    new TableCell(new Label{Text = plug.Info.Address, Wrap = WrapMode.None, Width = 100, TextAlignment = TextAlignment.Left}, false)),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Country:", 1354), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new Label{Text = plug.Info.Country, TextAlignment = TextAlignment.Left})),
                                new TableRow(),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Phone:", 1355), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new Label{Text = plug.Info.Phone, TextAlignment = TextAlignment.Left})),
                                new TableRow(),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Email:", 1357), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new LinkButton{Text = plug.Info.Email, Command = EmailLinkBtn, ToolTip = Localization.LocalizeString("Send email", 1380)}, false)),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Updates:", 1478), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new LinkButton{Text = upurlshort, Command = UpdateUrlBtn, ToolTip = Localization.LocalizeString("Open website", 1381) + " " + plug.Info.UpdateUrl}, false)),
                                new TableRow(
                                    new TableCell(new Label{Text = Localization.LocalizeString("Web site:", 1358), TextAlignment = TextAlignment.Right}, false),
                                    new TableCell(new LinkButton{Text = webshort, Command = WebLinkBtn, ToolTip = Localization.LocalizeString("Open website", 1381) + " " + plug.Info.WebSite}, false))
                            }
                        }
                    }
                }
            };
           
            return panel;
        }

        /// <summary>
        /// Maps each listed load-time value to its localized display text; any other value yields
        /// an empty string.
        /// </summary>
        static string PluginLoadTimeToString(PlugInLoadTime pluginlt)
        {
            switch (pluginlt)
            {
                case (PlugInLoadTime.AtStartup):
                    return Localization.LocalizeString("At Startup", 1369);

                case (PlugInLoadTime.Disabled):
                    return Localization.LocalizeString("Disabled", 1370);

                case (PlugInLoadTime.WhenNeeded):
                    return Localization.LocalizeString("When Needed", 1371);

                case (PlugInLoadTime.WhenNeededIgnoreDockingBars):
                    return Localization.LocalizeString("When Needed Ignore Docking Bars", 1372);

                case (PlugInLoadTime.WhenNeededOrOptionsDialog):
                    return Localization.LocalizeString("When Needed or Options Dialog", 1373);

                case (PlugInLoadTime.WhenNeededOrTabbedDockBar):
                    return Localization.LocalizeString("When Needed or Tabbed Dock Bar", 1374);

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Builds two read-only 250 by 150 text areas under icon headings, one listing
        /// plug.Commands and one listing Info.FileTypeDescriptions.
        /// </summary>
        StackLayout PropertiesCommandsAndFileTypesStackLayout(ref PluginInformation plug)
        {
            //Valid commands
            var txtArea_commands = new TextArea { ReadOnly = true, Width = 250, Height = 150 };
            // AppendLine puts each entry on its own line and leaves a line break after the last
            // one; an empty collection gives empty text.
            var sb = new System.Text.StringBuilder();
            foreach (var command in plug.Commands)
                sb.AppendLine(command);
            txtArea_commands.Text = sb.ToString();

            var txtArea_fileTypes = new TextArea { ReadOnly = true, Width = 250, Height = 150 };
            sb = new System.Text.StringBuilder();
            foreach (var fileType in plug.Info.FileTypeDescriptions)
                sb.AppendLine(fileType);
            txtArea_fileTypes.Text = sb.ToString();

            // Reads this panel's own assembly through GetType.
            var assembly = GetType().Assembly;

            var command_icon = RhinoIcons.TryGet(ResourceIds.CommandsPng);
            var type_icon = RhinoIcons.TryGet(ResourceIds.FolderopenPng);

            return new StackLayout
            {
                Orientation = Orientation.Horizontal,
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                Padding = new Padding(0, 10),
                Spacing = 20,
                Items =
                {
                    new StackLayout
                    {
                        Orientation = Orientation.Vertical,
                        VerticalContentAlignment = VerticalAlignment.Stretch,
                        Items =
                        {
                            new StackLayout
                            {
                                Padding = new Padding(0, 4),
                                Spacing = 4,
                                Orientation = Orientation.Horizontal,
                                Items =
                                {
                                    new StackLayoutItem(command_icon, VerticalAlignment.Bottom),
                                    new StackLayoutItem(new Label { Text = Localization.LocalizeString("Commands", 1359), VerticalAlignment = VerticalAlignment.Top}, VerticalAlignment.Top)
                                }
                            },
                            txtArea_commands
                        }
                    },
                    new StackLayout
                    {
                        Orientation = Orientation.Vertical,
                        VerticalContentAlignment = VerticalAlignment.Stretch,
                        Items =
                        {
                            new StackLayout
                            {
                                Padding = new Padding(0, 4),
                                Spacing = 4,
                                Orientation = Orientation.Horizontal,
                                Items =
                                {
                                    new StackLayoutItem(type_icon, VerticalAlignment.Bottom),
                                    new StackLayoutItem(new Label { Text = Localization.LocalizeString("File Types", 1360), VerticalAlignment = VerticalAlignment.Top}, VerticalAlignment.Top)
                                }
                            },
                            txtArea_fileTypes
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Builds the technical section: a heading, a divider, the plug-in id as a link that copies
        /// it, and the file name as a link that reveals the file.
        /// </summary>
        StackLayout PropertiesTechnicalInfo(ref PluginInformation plug)
        {
            var guid_cliptext = Localization.LocalizeString("Copy to clipboard", 1382);
            var reg_path_short = plug.Info.RegistryPath;
            var unavailable_text = Localization.LocalizeString("Unavailable", 1383);
            // A null registry path becomes the localized Unavailable text; a path longer than 50
            // characters is cut to 50 plus an ellipsis.
            if (reg_path_short == null)
            {
                reg_path_short = unavailable_text;
            }
            else
            {
                if (reg_path_short.Length > 50)
                    reg_path_short = reg_path_short.Substring(0, 50) + "...";
            }
            // File names over 50 characters show their first 50 characters plus "...", so a
            // 60-character path shows 53 characters; the tooltip keeps the full path.
            var dir_filename_short = plug.Info.FileName;
            if (dir_filename_short.Length > 50)
                dir_filename_short = dir_filename_short.Substring(0, 50) + "...";

            var menu_open_containing_folder_text = Localization.LocalizeString("Open containing folder", 1384);

            return new StackLayout
            {
                Padding = new Padding(0, 10),
                Orientation = Orientation.Vertical,
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                Items =
                {
                    new StackLayoutItem(new Label {Text = Localization.LocalizeString("Technical Information", 1361), TextAlignment = TextAlignment.Left}, HorizontalAlignment.Left),
                    new StackLayoutItem(new Divider(), HorizontalAlignment.Stretch, true),
                    new TableLayout
                    {
                        Padding = new Padding(6, 6, 2, 0),
                        Spacing = new Size(10, 4),
                        Rows =
                        {
                            new TableRow(
                                new TableCell(new Label{Text = Localization.LocalizeString("GUID ID:", 1362), TextAlignment = TextAlignment.Right}, false),
                                new TableCell(new LinkButton{Text = plug.Id.ToString(), Command = GuidLinkBtn, ToolTip = $"{guid_cliptext} {plug.Id}"}, false)),
                            new TableRow(),
                            new TableRow(
                                new TableCell(new Label{Text = Localization.LocalizeString("File Name:", 1363), TextAlignment = TextAlignment.Right}, false),
                                new TableCell(new LinkButton{Text = dir_filename_short, Command = MenuOpenContaingFolder, Width = 390, ToolTip = menu_open_containing_folder_text + " " + plug.Info.FileName}, false)),
                            new TableRow()
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Commands bound to the dialog's link buttons; PropertiesDialogButtonHandlers assigns all
        /// six, and each forwards to one click method below.
        /// </summary>
        ICommand EmailLinkBtn { get; set; }
        ICommand WebLinkBtn { get; set; }
        ICommand UpdateUrlBtn { get; set; }
        ICommand GuidLinkBtn { get; set; }
        ICommand RegPathLinkBtn { get; set; }
        ICommand MenuOpenContaingFolder { get; set; }

        /// <summary>
        /// Wraps a value in double quotes and escapes each embedded quote with a backslash, for use
        /// in the /usr/bin/open argument string; null becomes an empty quoted string. For example,
        /// my "site" becomes "my \"site\"".
        /// </summary>
        static string QuoteArgument(string value)
        {
            return "\"" + (value ?? string.Empty).Replace("\"", "\\\"") + "\"";
        }

        /// <summary>
        /// Opens the update URL, and does nothing for a null or empty URL. macOS hands the quoted
        /// URL to /usr/bin/open; other systems start the URL itself with UseShellExecute, so the
        /// default handler opens it.
        /// </summary>
        void UpdateURLBtn_Click()
        {
            string url = PluginInfo.Info.UpdateUrl;
            if (string.IsNullOrEmpty(url))
                return;

            ProcessStartInfo info = new ProcessStartInfo();
            if (Rhino.Runtime.HostUtils.RunningOnOSX)
            {
                info.FileName = "/usr/bin/open";
                info.Arguments = QuoteArgument(url);
            }
            else
            {
                info.FileName = url;
                info.UseShellExecute = true;
            }
            Process.Start(info);
        }

        /// <summary>
        /// Starts a mailto: URI built from the publisher email and does nothing for an empty email.
        /// On macOS the quoted URI goes to /usr/bin/open; elsewhere the URI is the process file
        /// name.
        /// </summary>
        void LinkBtn_Click()
        {
            string email = PluginInfo.Info.Email;
            if (string.IsNullOrEmpty(email))
                return;

            ProcessStartInfo info = new ProcessStartInfo();
            if (Rhino.Runtime.HostUtils.RunningOnOSX)
            {
                info.FileName = "/usr/bin/open";
                info.Arguments = QuoteArgument("mailto:" + email);
            }
            else
            {
                info.FileName = "mailto:" + email;
            }
            Process.Start(info);
        }

        /// <summary>
        /// Same steps as UpdateURLBtn_Click, but for Info.WebSite.
        /// </summary>
        void WebLinkBtn_Click()
        {
            string url = PluginInfo.Info.WebSite;
            if (string.IsNullOrEmpty(url))
                return;

            ProcessStartInfo info = new ProcessStartInfo();
            if (Rhino.Runtime.HostUtils.RunningOnOSX)
            {
                info.FileName = "/usr/bin/open";
                info.Arguments = QuoteArgument(url);
            }
            else
            {
                info.FileName = url;
                info.UseShellExecute = true;
            }
            Process.Start(info);
        }

        /// <summary>
        /// Copies the id text by setting Text on an Eto Clipboard, then echoes the id and
        /// m_cliptext to the Rhino command line; with no PluginInfo nothing happens.
        /// </summary>
        void GuidLinkBtn_Click()
        {
            var guid_str = PluginInfo?.Id.ToString();
            if (string.IsNullOrEmpty(guid_str)) return;
            var clip = new Clipboard { Text = guid_str };
            RhinoApp.WriteLine($"{PluginInfo.Id} {m_cliptext}");
        }

        /// <summary>
        /// Same pattern for the registry path; a null or empty path leaves the clipboard unchanged
        /// and prints nothing.
        /// </summary>
        void RegPathLinkBtn_Click()
        {
            var reg_path = PluginInfo?.Info.RegistryPath;
            if (string.IsNullOrEmpty(reg_path)) return;
            var clip = new Clipboard { Text = reg_path };
            RhinoApp.WriteLine(PluginInfo.Info.RegistryPath + " " + m_cliptext);
        }

        /// <summary>
        /// Wraps each click method in a RelayCommand that ignores its parameter. It is called first
        /// in the constructor so the link buttons built later find non-null commands.
        /// </summary>
        void PropertiesDialogButtonHandlers()
        {
            EmailLinkBtn = new RelayCommand<object>(obj =>
            {
                LinkBtn_Click();
            });
            WebLinkBtn = new RelayCommand<object>(obj =>
            {
                WebLinkBtn_Click();
            });
            GuidLinkBtn = new RelayCommand<object>(obj =>
            {
                GuidLinkBtn_Click();
            });
            RegPathLinkBtn = new RelayCommand<object>(obj =>
            {
                RegPathLinkBtn_Click();
            });
            UpdateUrlBtn = new RelayCommand<object>(obj =>
            {
                UpdateURLBtn_Click();
            });
            MenuOpenContaingFolder = new RelayCommand<object>(obj =>
            {
                MenuOpenContainingFolder_Click();
            });
        }

        /// <summary>
        /// Reveals the plug-in file. On Windows it first checks that the file exists and prints a
        /// message if not; on macOS it hands the file to open -R; on any other platform nothing
        /// happens.
        /// </summary>
        void MenuOpenContainingFolder_Click()
        {
            var path = PluginInfo.Info.FileName;
            if (HostUtils.RunningOnWindows)
            {
                if (!File.Exists(path))
                {
                    RhinoApp.WriteLine(Localization.LocalizeString("Plug-in path not found", 1347));
                    return;
                }
                // Explorer's /select option opens the folder with the file highlighted; the path
                // is quoted so spaces do not split it.
                Process.Start("explorer.exe", $"/select,\"{path}\"");
            }
            else if (HostUtils.RunningOnOSX)
            {
                // The -R option of open reveals the file in Finder; QuoteArgument keeps a path
                // with spaces as one argument.
                Process.Start("/usr/bin/open", "-R " + QuoteArgument(path));
            }
        }
    }
}
