/*
 * Builds the modal dialog in which the user chooses which block properties and block attributes to
 * export. Two BlockGridView instances, one over the view model's properties collection and one
 * over its attributes collection, sit in a vertical splitter under a prompt label. All of it is
 * wrapped in a scrollable. The dialog's default button is bound to the view model's
 * DefaultButtonEnabled, which the grids notify after each selection change.
 */
namespace Commands.Commands.ExportBlockAttributes
{
    using Eto.Forms;
    using Rhino.UI;
    using Rhino.UI.Controls;
    using Rhino.UI.Forms;
    using System;

    internal class ExportBlockAttributesDialog : CommandDialog
    {
        public ExportBlockAttributesViewModel ViewModel { get; private set; }
        public ExportBlockAttributesDialog(ExportBlockAttributesViewModel viewModel)
        {
            // With a null view model the constructor returns before any title, binding or content
            // is set.
            if (viewModel is null)
                return;

            DataContext = ViewModel = viewModel;

            Title = Localization.LocalizeString("Export Block Attributes", 2743);
            MinimumSize = new Eto.Drawing.Size(324, 424);
            Resizable = true;
            // The binding resolves through DataContext, so it depends on the assignment above.
            DefaultButton.BindDataContext(c => c.Enabled, (ExportBlockAttributesViewModel m) => m.DefaultButtonEnabled);
            // CreateUi reads ViewModel, so it must run after ViewModel is assigned.
            Content = CreateUi();
        }
        public Eto.Forms.Scrollable CreateUi()
        {
            var layout = new Eto.Forms.TableLayout
            {
                Spacing = new Eto.Drawing.Size(8, 8)
            };

            var label = new Eto.Forms.Label
            {
                Text = Localization.LocalizeString("Select properties and attributes to export:", 2744)
            };

            var propertiesGrid = new BlockGridView(ViewModel, ViewModel.BlockPropertiesCollection, Localization.LocalizeString("Property", 2745));
            var attributesGrid = new BlockGridView(ViewModel, ViewModel.BlockAttributesCollection, Localization.LocalizeString("Attribute", 2746));

            var propertiesGridLabelSep = new LabelSeparator
            {
                Text = Localization.LocalizeString("Block Properties", 2747)
            };

            var attributesGridLabelSep = new LabelSeparator
            {
                Text = Localization.LocalizeString("Block Attributes", 2748)
            };

            var propertiesGridLayout = new Eto.Forms.TableLayout
            {
                Spacing = new Eto.Drawing.Size(8, 8)
            };
            propertiesGridLayout.Rows.Add(propertiesGridLabelSep);
            // ScaleHeight makes the grid row, not the separator row, take the height the splitter
            // gives this pane.
            propertiesGridLayout.Rows.Add(new Eto.Forms.TableRow(propertiesGrid) { ScaleHeight = true });

            var attributesGridLayout = new Eto.Forms.TableLayout
            {
                Spacing = new Eto.Drawing.Size(8, 8)
            };
            attributesGridLayout.Rows.Add(attributesGridLabelSep);
            attributesGridLayout.Rows.Add(new Eto.Forms.TableRow(attributesGrid) { ScaleHeight = true });

            // Each pane keeps a minimum of 100, and the divider starts at 200, so the properties
            // pane opens at 200 high.
            var splitter = new Eto.Forms.Splitter
            {
                Orientation = Eto.Forms.Orientation.Vertical,
                Panel1 = propertiesGridLayout,
                Panel2 = attributesGridLayout,
                Panel1MinimumSize = 100,
                Panel2MinimumSize = 100,
                Position = 200,
            };

            layout.Rows.Add(label);
            layout.Rows.Add(new Eto.Forms.TableRow(splitter) { ScaleHeight = true });

            var scrollable = new Eto.Forms.Scrollable
            {
                Border = Eto.Forms.BorderType.None,
                Content = layout
            };

            // Pinning the layout width to the scrollable's client width makes the layout follow
            // the dialog's width instead of keeping its own.
            scrollable.SizeChanged += (_, _) =>
            {
                layout.Width = scrollable.ClientSize.Width;
            };
            return scrollable;
        }
    }
}
