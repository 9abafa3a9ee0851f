/*
 * Shows the option bundles of an OptionsExportViewModel in a multi-select tree grid, where each
 * row can be checked for export and shows its name, whether its options exist, and an approximate
 * size. The grid's data store and the Export button's enabled state are bound to the view model.
 * Header clicks sort through comparers the model owns, and the B key flips the check on the
 * selected rows. On load the model restores its chosen paths and sorts by existence, and chosen
 * paths are saved on closing only when Result is Success. Two nested custom cells bind a label or
 * checkbox to each row's OptionBundle.
 */
using System;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.ImportExportSettings
{
    internal class GranularOptionsExportDialog : CommandDialog
    {
        /// <summary>
        /// Is null if DataContext is not an OptionsExportViewModel; the members below all assume
        /// the constructor's view model is still the DataContext.
        /// </summary>
        public OptionsExportViewModel Model => DataContext as OptionsExportViewModel;
        
        public GranularOptionsExportDialog(OptionsExportViewModel vm)
        {
            Title = "Options Export";
            MinimumSize = new Size(360, 300);
            Size = new Size(380, 300);
            Resizable = true;
            Maximizable = false;
            Minimizable = false;
            DataContext = vm;
            
            InitLayout();
            // Result starts as Cancel, so OnClosing saves paths only if Result has been set to
            // Success before the dialog closes.
            Result = Rhino.Commands.Result.Cancel;
        }

        private void InitLayout()
        {
            // Because AllowColumnReordering is false, each column's DisplayIndex stays equal to
            // its position, which SortColumns relies on to pick a comparer.
            var optionTreeView = new TreeGridView
            {
                AllowMultipleSelection = true, 
                AllowColumnReordering = false,
                AllowEmptySelection = true,
                AllowDrop = false,
                Columns =
                {
                    new GridColumn
                    {
                        HeaderToolTip = "Toggle to inclue or exclude options",
                        Width = 80,
                        Expand = false,
                        Sortable = true,
                        Editable = true,
                        AutoSize = true,
                        Resizable = false,
                        DataCell = new OptionCheckBoxCell(nameof(OptionBundle.Checked)),
                        CellToolTipBinding = Binding.Property((OptionBundle bundle) => bundle.Checked)
                                                  .Convert(c => c ? "This will be included in the export" : "This will not be included in the export")
                    },
                    new GridColumn
                    {
                        HeaderText = "Name",
                        Editable = false,
                        Expand = true,
                        Sortable = true,
                        AutoSize = true,
                        DataCell = new OptionTextBoxCell(nameof(OptionBundle.Name)),
                        CellToolTipBinding = Binding.Property((OptionBundle bundle) => bundle.Tooltip)
                    },
                    new GridColumn
                    {
                        HeaderText = "Exists",
                        Editable = false,
                        Expand = false,
                        Sortable = true,
                        AutoSize = true,
                        DataCell = new OptionTextBoxCell(Binding.Property((OptionBundle ob) => ob.Enabled ? "✓" : null))
                                       { TextAlignment = TextAlignment.Center, ShowTextEnabled = false },
                        CellToolTipBinding = Binding.Property((OptionBundle bundle) => bundle.Enabled)
                                                  .Convert(e => e ? "Options exist" : "Options do not exist")
                    },
                    new GridColumn
                    {
                        HeaderText = "Size",
                        HeaderTextAlignment = TextAlignment.Center,
                        HeaderToolTip = "Approximate File Size before compression. Actual file will be smaller.",
                        Editable = false,
                        Sortable = true,
                        Expand = false,
                        Resizable = false,
                        AutoSize = true,
                        DataCell = new OptionTextBoxCell(nameof(OptionBundle.FileSize))
                                       { TextAlignment = TextAlignment.Center }
                    }
                }
            };
            // The grid reads its rows from vm.Options, cast to the tree store type the grid's
            // DataStore expects.
            optionTreeView.BindDataContext(
                grid => grid.DataStore,
                Binding.Property((OptionsExportViewModel vm) => vm.Options).Cast<ITreeGridStore<ITreeGridItem>>()
            );

            optionTreeView.ColumnHeaderClick += SortColumns;

            // Whenever the model raises RefreshViewObject, the last column (Size) shows the
            // projected total size in its header, or empty text when that value is null.
            Model.PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(OptionsExportViewModel.RefreshViewObject))
                   optionTreeView.Columns[^1].HeaderText = Model.CalculateTotalProjectedFileSize() ?? "";
            };

            DefaultButton.Text = "Export";
            // Export is enabled only while at least one option is checked, and this is
            // re-evaluated each time RefreshViewBinding changes.
            DefaultButton.BindDataContext(button => button.Enabled, Model.RefreshViewBinding.Convert(_ => Model.Options.AnyChecked()));
            
            Content = new RhinoDialogTableLayout { Rows = { optionTreeView } };
        }

        /// <summary>
        /// Display indices 0 to 3 pick the model's comparer for checked, name, existence or size,
        /// and any other index does nothing. The comparer is toggled before the model's options are
        /// sorted with it, then the grid is reloaded to show the new order.
        /// </summary>
        private void SortColumns(object a, GridColumnEventArgs e)
        {
            if (!e.Column.Sortable)
                return;

            BundleComparer comp = e.Column.DisplayIndex switch
            {
                0 => Model.CheckedSort,
                1 => Model.NameSort,
                2 => Model.FoundSort,
                3 => Model.FileSizeSort,
                _ => null
            };
            
            if (comp == null)
                return;
            
            comp.Toggle();
            Model.Options.Sort(comp);
            FindChild<TreeGridView>()?.ReloadData();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            // B toggles Checked on every selected bundle and reloads each row; the selection taken
            // before the loop is assigned back afterwards so the same rows stay selected.
            if (e.KeyData == Keys.B)
            {
                var optionTreeView = FindChild<TreeGridView>();
                var selectedRows = optionTreeView.SelectedRows;
                
                foreach (OptionBundle item in optionTreeView.SelectedItems)
                {
                    item.Checked = !item.Checked;
                    optionTreeView.ReloadItem(item);
                }

                optionTreeView.SelectedRows = selectedRows;
            }
        }

        /// <summary>
        /// Saves the chosen paths only when Result is Success, after the base closing logic has
        /// run.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);
            
            if (Result == Rhino.Commands.Result.Success)  // user clicked export
                Model.SaveChosenPaths();
        }

        /// <summary>
        /// Chosen paths are restored before the first sort, so the bundles start ordered by whether
        /// their options exist.
        /// </summary>
        protected override void OnLoadComplete(EventArgs e)
        {
            base.OnLoadComplete(e);
            
            Model.LoadChosenPaths();
            Model.Options.Sort(Model.FoundSort);
        }

        /// <summary>
        /// Once the dialog is visible, the grid is reloaded and its first row selected and focused,
        /// so keys such as B act on the list straight away; nothing happens if no tree grid is
        /// found.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            if (FindChild<TreeGridView>() is not {} grid)
                return;
            
            grid.ReloadData();
            grid.SelectedRow = 0;
            grid.Focus();
        }
        
        
        /// <summary>
        /// Label cell whose text comes from a named property or a supplied binding, and whose
        /// enabled state follows the bundle's Enabled property by default.
        /// </summary>
        private class OptionTextBoxCell : CustomCell
        {
            private IndirectBinding<string> TextBinding { get; }
            private IndirectBinding<bool> EnabledBinding { get; }
            public TextAlignment TextAlignment { get; set; } = TextAlignment.Left;
            public bool ShowTextEnabled { get; set; } = true;

            public OptionTextBoxCell(string textPropertyName, string enabledPropertyName = nameof(OptionBundle.Enabled))
            {
                EnabledBinding = Binding.Property<bool>(enabledPropertyName);
                TextBinding = Binding.Property<string>(textPropertyName);
            }

            public OptionTextBoxCell(IndirectBinding<string> textBinding, string enabledPropertyName = nameof(OptionBundle.Enabled))
            {
                EnabledBinding = Binding.Property<bool>(enabledPropertyName);
                TextBinding = textBinding;
            }

            /// <summary>
            /// The label starts with Enabled taken from ShowTextEnabled, then both bindings attach;
            /// they resolve against whatever DataContext OnConfigureCell assigns.
            /// </summary>
            protected override Control OnCreateCell(CellEventArgs args)
            {
                var label = new Label()
                {
                    Enabled = ShowTextEnabled,
                    TextAlignment = TextAlignment
                };

                if (TextBinding != null)
                    label.BindDataContext(l => l.Text, TextBinding);

                if (EnabledBinding != null)
                    label.BindDataContext(l => l.Enabled, EnabledBinding);

                return label;
            }

            /// <summary>
            /// Points the control at the row's item each time the cell is configured for a row, so
            /// the control's bindings show that row's bundle.
            /// </summary>
            protected override void OnConfigureCell(CellEventArgs args, Control control)
            {
                control.DataContext = args.Item;
            }
        }

        
        /// <summary>
        /// Checkbox cell bound to the named bool property for Checked and to the bundle's Enabled
        /// property, so rows whose options do not exist cannot be toggled.
        /// </summary>
        private class OptionCheckBoxCell : CustomCell
        {
            private IndirectBinding<bool> CheckedBinding { get; }
            private IndirectBinding<bool> EnabledBinding { get; }

            public OptionCheckBoxCell(string checkedPropertyName, string enabledPropertyName = nameof(OptionBundle.Enabled))
            {
                CheckedBinding = Binding.Property<bool>(checkedPropertyName);
                EnabledBinding = Binding.Property<bool>(enabledPropertyName);
            }
            
            protected override Control OnCreateCell(CellEventArgs args)
            {
                var checkBox = new CheckBox();
                
                if (EnabledBinding != null)
                    checkBox.BindDataContext(l => l.Enabled, EnabledBinding);
                
                if (CheckedBinding != null)
                    checkBox.BindDataContext(l => l.Checked, CheckedBinding.ToBool(true, false, false));

                return checkBox;
            }
            
            protected override void OnConfigureCell(CellEventArgs args, Control control) => control.DataContext = args.Item;
        }
    }
}
