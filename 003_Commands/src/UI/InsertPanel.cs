/*
 * Builds the Eto panel for the Insert command dialog, with a name row, link and URL rows, an
 * editable description, an "insert as" choice beside a preview image, and insertion point, scale
 * and rotation options. Controls read and write an InsertCommandViewModel through data-context
 * bindings, and click handlers cast DataContext to that type, so it must be assigned before the
 * user interacts. The constructor builds rows top to bottom, and helper methods supply each
 * composite row. Some widths and heights are set in LoadComplete handlers, because preferred sizes
 * are measured only after load. Pressing Enter clicks the owning dialog's default button.
 */
namespace Commands.UI
{
    using System;
    using System.Collections.Generic;
    using global::Commands.Commands;
    using global::Commands.ViewModels;
    using Eto.Drawing;
    using Eto.Forms;
    using Rhino.DocObjects;
    using Rhino.Display;
    using Rhino.UI;
    using Rhino.UI.Controls;

    /// <summary>Utility class used in the Insert command to control the screen layout.</summary>
    public class InsertPanel : RhinoDialogPanel
    {
        /// <summary>
        /// Horizontal gap in pixels between the three option columns built in CreateOptions; the
        /// vertical part of that spacing is zero.
        /// </summary>
        const int SectionGap = 20;
        /// <summary>
        /// Extra pixels added to each section heading's measured text width, so the separator line
        /// extends past the text by at least this much.
        /// </summary>
        const int MinimumLineLength = 24;

        /// <summary>Initializes a new instance of the InsertPanel class.</summary>
        /// <param name="initialDisplayMode">The initial preview display mode.</param>
        /// <param name="initialProjection">The initial preview projection.</param>
        /// <param name="decimalDisplayPrecision">The number of decimal places to format floating-point values.</param>
        public InsertPanel(DisplayMode initialDisplayMode, DefinedViewportProjection initialProjection, int decimalDisplayPrecision)
        {
            // Must be set before CreateOptions runs below, because NewNumberControl reads it when
            // it builds each spinner.
            DecimalDisplayPrecision = decimalDisplayPrecision;

            #region Widget definitions
            // Starts with empty text; the binding fills it from LinkDescription, and the row is
            // hidden while that text is null, empty or whitespace.
            var link_descr_label = RhinoLayout.NewLabelSeparator(string.Empty);
            link_descr_label.TextBinding.BindDataContext<InsertCommandViewModel>(m => m.LinkDescription);
            link_descr_label.BindDataContext(c => c.Visible, Binding.Property((InsertCommandViewModel m) => m.LinkDescription).Convert(r => !string.IsNullOrWhiteSpace(r)));

            var url_label = RhinoLayout.NewLabelSeparator(Localization.LocalizeString("URL", 619));
            // The URL label and link share the same visibility rule, so both appear only when Url
            // has non-whitespace text.
            url_label.BindDataContext(c => c.Visible, Binding.Property((InsertCommandViewModel m) => m.Url).Convert(r => !string.IsNullOrWhiteSpace(r)));

            var url_link = new LinkButton();
            url_link.TextBinding.BindDataContext<InsertCommandViewModel>(m => m.UrlDescription);
            url_link.Click += (sender, e) =>
            {
                // Reads Url at click time rather than from the bound text, because the link shows
                // UrlDescription, not the address itself.
                var url = ((InsertCommandViewModel)DataContext).Url;
                if (!string.IsNullOrEmpty(url) && url.IndexOf("//", StringComparison.Ordinal) < 0)
                    url = "http://" + url;
                Application.Instance.Open(url);
            };
            url_link.BindDataContext(c => c.Visible, Binding.Property((InsertCommandViewModel m) => m.Url).Convert(r => !string.IsNullOrWhiteSpace(r)));

            // The small fixed size only stops the text area from asking for a large default size;
            // its row is scaled below, so it still grows with the panel.
            var block_descr_ctrl = new TextArea { Size = new Size(10, 10) /* disable TextArea wide long initial size */ };
            block_descr_ctrl.TextBinding.BindDataContext<InsertCommandViewModel>(r => r.BlockDescription);
            block_descr_ctrl.BindDataContext(c => c.ReadOnly, (InsertCommandViewModel m) => m.BlockDescriptionIsReadOnly);

            // The null middle cell leaves empty space between the radio group and the preview.
            var file_row = new TableRow(CreateInsertAsGroup(), null, CreatePreviewImage(initialDisplayMode, initialProjection));
            #endregion

            var layout = new RhinoDialogTableLayout(true);
            layout.Rows.Add(CreateNameRow());
            layout.Rows.Add(link_descr_label);
            layout.Rows.Add(TableLayout.Horizontal(url_label, url_link).With(r => r.Spacing = RhinoLayout.Spacing(SpacingType)));
            layout.Rows.Add(RhinoLayout.NewLabelSeparator(Localization.LocalizeString("Description", 621)));
            // ScaleHeight makes this row take the spare vertical space when the dialog is resized,
            // so only the description area stretches.
            layout.Rows.Add(new TableRow(block_descr_ctrl) { ScaleHeight = true });
            layout.Rows.Add(new RhinoNestedTableLayout(SpacingType, file_row));
            layout.Rows.Add(CreateOptions());

            Content = layout;
            // Enter is handled at panel level so it can trigger the dialog's default button (see
            // TrapReturnKeyPress).
            KeyDown += TrapReturnKeyPress;
        }

        /// <summary>Gets the number of decimal places used for number controls.</summary>
        private int DecimalDisplayPrecision { get; }

        /// <summary>Get the SpacingType.</summary>
        private RhinoLayout.SpacingType SpacingType { get { return RhinoLayout.SpacingType.Dialog; } }

        /// <summary>Create the "insert as" group</summary>
        /// <returns>The UI panel for the "insert as" group</returns>
        private Panel CreateInsertAsGroup()
        {
            // Creates one radio button per InsertAsMode value, labelled through an indexer lookup
            // in g_insert_mode_names, so every enum value must have an entry there or the lookup
            // throws.
            var radioButtons = new EnumRadioButtonList<InsertCommandArguments.InsertAsMode>
                {
                    Orientation = Orientation.Vertical,
                    Spacing = RhinoLayout.Spacing(SpacingType),
                    GetText = v => g_insert_mode_names[v]
                }
                .With(r => r.SelectedValueBinding.BindDataContext<InsertCommandViewModel>(m => m.InsertAs));

            // The label sits above the radio buttons, using only the height part of the dialog
            // spacing.
            return new StackLayout
            {
                Spacing = RhinoLayout.Spacing(SpacingType).Height,
                Items =
                {
                    new Label { Text = Localization.LocalizeString("Insert as", 515) },
                    radioButtons,
                }
            };
        }

        /// <summary>
        /// Static, so the localized names are looked up once per type load and are shared by all
        /// panels.
        /// </summary>
        static readonly Dictionary<InsertCommandArguments.InsertAsMode, string> g_insert_mode_names = new Dictionary<InsertCommandArguments.InsertAsMode, string>
        {
            {InsertCommandArguments.InsertAsMode.Block, Localization.LocalizeString("Block instance", 512)},
            {InsertCommandArguments.InsertAsMode.Objects, Localization.LocalizeString("Individual objects", 991)},
            {InsertCommandArguments.InsertAsMode.ObjectsInGroup, Localization.LocalizeString("As group", 1284)},
        };

        /// <summary>Create the preview image.</summary>
        /// <param name="initialDisplayMode">The initial preview display mode.</param>
        /// <param name="initialProjection">The initial preview projection.</param>
        /// <returns>A UI control for the preview image.</returns>
        private TableLayout CreatePreviewImage(DisplayMode initialDisplayMode, DefinedViewportProjection initialProjection)
        {
            // Fixed 125×75 image size; the bitmap itself comes from the view model's
            // PreviewBitmap.
            var imageview = new ImageView { Size = new Size(125, 75) }
                .With(iv => iv.BindDataContext(c => c.Image, (InsertCommandViewModel m) => m.PreviewBitmap));

            // Image context menu
            var imagePanel = new Panel { Content = imageview, ContextMenu = new ContextMenu() };

            // The first RadioCommand created becomes the Controller of every later one, which
            // makes the display-mode items one mutually exclusive group.
            RadioCommand group_display = null;
            foreach (var displayModeName in Enum.GetNames(typeof(DisplayMode)))
            {
                var dm = displayModeName; // closure
                var radioCmd = new RadioCommand((s, e) => ChangeDisplayMode(dm));

                group_display = group_display ?? radioCmd;
                radioCmd.Controller = group_display;
                // Matches by enum name, so the item whose name equals the initial display mode
                // starts checked.
                if (dm == Enum.GetName(typeof(DisplayMode), initialDisplayMode))
                    radioCmd.Checked = true;

                var item = radioCmd.CreateMenuItem();
                // Menu text is the raw enum name, not a localized string.
                item.Text = dm;
                imagePanel.ContextMenu.Items.Add(item);
            }

            // Separates the display-mode group from the projection group in the same context menu.
            imagePanel.ContextMenu.Items.AddSeparator();

            // A second controller, separate from group_display, so picking a projection does not
            // uncheck the chosen display mode.
            RadioCommand group_nameviews = null;
            foreach (var definedViewportProjection in Enum.GetNames(typeof(DefinedViewportProjection)))
            {
                var dm = definedViewportProjection; // closure
                var radioCmd = new RadioCommand((s, e) => ChangeDefinedViewportProjection(dm));

                group_nameviews = group_nameviews ?? radioCmd;
                radioCmd.Controller = group_nameviews;
                if (dm == Enum.GetName(typeof(DefinedViewportProjection), initialProjection))
                    radioCmd.Checked = true;

                var item = radioCmd.CreateMenuItem();
                item.Text = dm;
                imagePanel.ContextMenu.Items.Add(item);
            }

            // AutoSized keeps the bordered scrollable at its natural size instead of stretching
            // with the table cell.
            return TableLayout.AutoSized(new Scrollable
            {
                Border = BorderType.Line,
                Content = imagePanel,
                Padding = new Padding(2),
            });
        }

        /// <summary>
        /// Turns a menu item's enum name back into a DisplayMode, ignoring case, and writes it only
        /// when it differs from the current value. It does nothing when DataContext is not the view
        /// model or the name does not parse.
        /// </summary>
        private void ChangeDisplayMode(string mode)
        {
            if (DataContext is InsertCommandViewModel viewmodel
                && Enum.TryParse(mode, true, out DisplayMode displaymode)
                && viewmodel.PreviewDisplayMode != displaymode)
            {
                viewmodel.PreviewDisplayMode = displaymode;
            }
        }

        /// <summary>
        /// Same pattern as ChangeDisplayMode, applied to the preview projection.
        /// </summary>
        private void ChangeDefinedViewportProjection(string projection)
        {
            if (DataContext is InsertCommandViewModel viewmodel
                && Enum.TryParse(projection, true, out DefinedViewportProjection definednamedview)
                && viewmodel.PreviewProjection != definednamedview)
            {
                viewmodel.PreviewProjection = definednamedview;
            }
        }

        /// <summary>Create the name row.</summary>
        /// <returns>A UI control for the name row.</returns>
        private TableLayout CreateNameRow()
        {
            // The drop-down lists BlockList, and its selection is bound by index to
            // BlockListSelectedIndex.
            var combobox = new BlockNameDropDown()
                .With(ctrl =>
                {
                    ctrl.BindDataContext(c => c.DataStore, (InsertCommandViewModel m) => m.BlockList);
                    ctrl.SelectedIndexBinding.BindDataContext<InsertCommandViewModel>(m => m.BlockListSelectedIndex);
                });
            var open_button = RhinoLayout.NewFileOpenImageButton()
                .With(ctrl =>
                {
                    // Delegates to the view model, which handles the file browse, passing the
                    // button as sender.
                    ctrl.Click += (sender, e) => ((InsertCommandViewModel)DataContext).BrowseForFileButtonClick(sender);
                    ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableFileNameButton);
                    ctrl.BindDataContext(c => c.Visible, (InsertCommandViewModel m) => m.ShowFileNameButton);
                });
            var nested = new RhinoNestedTableLayout(SpacingType);
            // Three cells: label, block or file name drop-down in a cell that takes the spare
            // width, and the open-file button.
            nested.Rows.Add(new TableRow(
                RhinoLayout.NewLabel(Localization.LocalizeString("Name", 1285)), // label
                new TableCell(new RhinoNestedTableLayout(SpacingType, null, combobox, null) { }, true), // block name or file name
                open_button)); // button to open a file
            return nested;
        }

        /// <summary>
        /// Builds a label and input row with a trailing empty cell. The label copies the input's
        /// enabled state now and follows every later change, so a disabled spinner also greys out
        /// its label.
        /// </summary>
        private TableRow Field(string text, Control input)
        {
            var label = new Label { Text = text, Wrap = WrapMode.None };

            label.VerticalAlignment = VerticalAlignment.Center;
            label.Enabled = input.Enabled;
            input.EnabledChanged += (sender, e) => label.Enabled = input.Enabled;

            // Each call adds its own LoadComplete handler, which fixes the label width to its
            // measured width rounded up (31.2 becomes 32), so the text is not clipped.
            LoadComplete += (sender, e) => label.Width = (int)Math.Ceiling(label.GetPreferredSize().Width);

            return new TableRow(label, input, null);
        }

        /// <summary>
        /// Builds one option column: the heading separator, then the checkbox rows, then the
        /// label-input field rows. A final null row takes any extra height so the content stays at
        /// the top.
        /// </summary>
        private TableLayout Section(string heading, Control[] checks, params TableRow[] fields)
        {
            var spacing = RhinoLayout.Spacing(SpacingType);

            // Checkboxes
            var cblayout = new TableLayout { Spacing = spacing };
            foreach (var cb in checks)
                cblayout.Rows.Add(cb);

            // input-label pairs (fields)
            var fieldlayout = new TableLayout { Spacing = spacing };
            foreach (var field in fields)
                fieldlayout.Rows.Add(field);

            // Group it all together
            var separator = new LabelSeparator { Text = heading };
            // Measured after load, then rounded up and extended: a preferred width of 70.4 gives
            // 71 + 24 = 95 pixels.
            LoadComplete += (sender, e) => separator.Width = (int)Math.Ceiling(separator.GetPreferredSize().Width) + MinimumLineLength;

            return new TableLayout
            {
                Spacing = spacing,
                Rows =
                {
                    separator,
                    cblayout,
                    fieldlayout,
                    null,
                }
            };
        }

        /// <summary>Create a number box control and initialize the Precision
        /// to one if the document precision is zero.</summary>
        /// <returns>A UI control for numbers.</returns>
        private NumericStepper NewNumberControl()
        {
            // At least one decimal place is shown, so a precision of 0 gives 1 and a precision of
            // 3 stays 3.
            return new NumericStepper
            {
                DecimalPlaces = Math.Max(1, DecimalDisplayPrecision),
                Increment = 0.1,
            };
        }

        /// <summary>Create the options UI</summary>
        /// <returns>A UI control for the options.</returns>
        private TableLayout CreateOptions()
        {

            // While PromptInsertionPoint is checked, the X, Y and Z spinners are disabled through
            // the inverted bindings below.
            var insert_pt_cb = new CheckBox
            {
                Text = Localization.LocalizeString("Prompt", 517)
            }.With(c => c.CheckedBinding.BindDataContext<InsertCommandViewModel>(m => m.PromptInsertionPoint));
            var ipt_x_spinner = NewNumberControl().With(ctrl => ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.InsertionPointX));
            ipt_x_spinner.BindDataContext(c => c.Enabled, Binding.Property((InsertCommandViewModel m) => m.PromptInsertionPoint).Convert(prompt => !prompt));
            var ipt_y_spinner = NewNumberControl().With(ctrl => ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.InsertionPointY));
            ipt_y_spinner.BindDataContext(c => c.Enabled, Binding.Property((InsertCommandViewModel m) => m.PromptInsertionPoint).Convert(prompt => !prompt));
            var ipt_z_spinner = NewNumberControl().With(ctrl => ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.InsertionPointZ));
            ipt_z_spinner.BindDataContext(c => c.Enabled, Binding.Property((InsertCommandViewModel m) => m.PromptInsertionPoint).Convert(prompt => !prompt));


            // Unlike the insertion point, the scale and rotation enabled states come straight from
            // view model properties rather than being inverted here.
            var prompt_scale_cb = new CheckBox
            {
                Text = Localization.LocalizeString("Prompt", 518)
            }.With(c => c.CheckedBinding.BindDataContext<InsertCommandViewModel>(m => m.PromptScale));
            var scale_uniform = new CheckBox
            {
                Text = Localization.LocalizeString("Uniform", 519)
            }.With(ctrl =>
            {
                ctrl.CheckedBinding.BindDataContext<InsertCommandViewModel>(m => m.UniformlyScale);
                // The Uniform checkbox shares its enable flag with the X spinner; Y and Z use a
                // separate flag.
                ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableScaleXControls);
            });
            var scale_x_spinner = NewNumberControl().With(ctrl =>
            {
                ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.ScaleX);
                ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableScaleXControls);
            });
            var scale_y_spinner = NewNumberControl().With(ctrl =>
            {
                ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.ScaleY);
                ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableScaleYZControls);
            });
            var scale_z_spinner = NewNumberControl().With(ctrl =>
            {
                ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.ScaleZ);
                ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableScaleYZControls);
            });

            var prompt_rotate_cb = new CheckBox
            {
                Text = Localization.LocalizeString("Prompt", 520)
            }.With(c => c.CheckedBinding.BindDataContext<InsertCommandViewModel>(m => m.PromptRotation));
            var angle_spinner = NewNumberControl().With(ctrl =>
            {
                ctrl.ValueBinding.BindDataContext<InsertCommandViewModel>(m => m.Rotation);
                ctrl.BindDataContext(c => c.Enabled, (InsertCommandViewModel m) => m.EnableRotationControls);
            });

            // These empty panels fill the second checkbox slot in the insertion point and rotation
            // columns, which have no checkbox matching Uniform.
            var insert_spacer = new Panel();
            var rotation_spacer = new Panel();

            // Giving both spacers the Uniform checkbox's measured height (rounded up) lines up the
            // field rows in all three columns.
            LoadComplete += (sender, e) => insert_spacer.Height = rotation_spacer.Height = (int)Math.Ceiling(scale_uniform.GetPreferredSize().Height);

            var layout = new TableLayout { Spacing = new Size(SectionGap, 0) };
            // Each column cell is scaled, so the three sections share the available width.
            layout.Rows.Add(new TableRow(
                new TableCell(Section(Localization.LocalizeString("Insertion Point", 1287), new Control[] { insert_pt_cb, insert_spacer }, Field(Localization.LocalizeString("X", 1288), ipt_x_spinner), Field(Localization.LocalizeString("Y", 2012), ipt_y_spinner), Field(Localization.LocalizeString("Z", 2211), ipt_z_spinner)), true),
                new TableCell(Section(Localization.LocalizeString("Scale", 522), new Control[] { prompt_scale_cb, scale_uniform }, Field(Localization.LocalizeString("X", 1290), scale_x_spinner), Field(Localization.LocalizeString("Y", 2121), scale_y_spinner), Field(Localization.LocalizeString("Z", 2212), scale_z_spinner)), true),
                new TableCell(Section(Localization.LocalizeString("Rotation", 523), new Control[] { prompt_rotate_cb, rotation_spacer }, Field(Localization.LocalizeString("Angle", 1544), angle_spinner)), true)
            ));
            // The trailing null row absorbs any extra height below the options.
            layout.Rows.Add(null);

            return layout;
        }

        /// <summary>
        /// For Enter only, clicks the default button of the parent dialog. The null-conditional
        /// calls mean nothing happens when the parent is not a Dialog or has no default button.
        /// </summary>
        private void TrapReturnKeyPress(object sender, KeyEventArgs args)
        {
            if (args.Key != Keys.Enter)
                return;
            (ParentWindow as Dialog)?.DefaultButton?.PerformClick();
        }
    }
}
