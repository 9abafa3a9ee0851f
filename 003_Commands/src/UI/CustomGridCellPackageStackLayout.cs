/*
 * Lays out one package cell for a grid. It places an icon on the left, an expanding column with a
 * bold name and a word-wrapped truncated description, and a right-hand table with the installed
 * version and the update version, each beside a status icon. Every control binds to the
 * DataContext as a PackageInformation, so the same layout shows whichever package the cell is
 * given.
 */
namespace Commands.UI
{
    internal class CustomGridCellPackageStackLayout : Eto.Forms.StackLayout
    {
        public CustomGridCellPackageStackLayout()
        {
            var nameLabel = new Eto.Forms.Label
            {
                Font = Rhino.Resources.EtoFonts.BoldHeadingFont
            };
            // BindDataContext reads Name from whatever object is the current DataContext, so the
            // text follows when the cell is given a different package.
            nameLabel.BindDataContext(c => c.Text, (global::Commands.ViewModels.PackageInformation m) => m.Name);

            var descLabel = new Eto.Forms.Label
            {
                Wrap = Eto.Forms.WrapMode.Word
            };
            descLabel.BindDataContext(c => c.Text, (global::Commands.ViewModels.PackageInformation m) => m.TruncatedDescription);

            var iconView = new Eto.Forms.ImageView
            {
                Height = 32,
                Width = 32
            };
            iconView.BindDataContext(c => c.Image, (global::Commands.ViewModels.PackageInformation m) => m.Icon);

            var versionLabel = new Eto.Forms.Label
            {
                TextAlignment = Eto.Forms.TextAlignment.Right
            };
            // Convert adds a "v" prefix to the version, so "2.0.1" is displayed as "v2.0.1".
            versionLabel.TextBinding.BindDataContext(Eto.Forms.Binding.Property(
                    (global::Commands.ViewModels.PackageInformation m) => m.Version).Convert(r => "v" + r));

            var newVersionLabel = new Eto.Forms.Label
            {
                TextAlignment = Eto.Forms.TextAlignment.Right
            };
            newVersionLabel.TextBinding.BindDataContext(Eto.Forms.Binding.Property(
                    (global::Commands.ViewModels.PackageInformation m) => m.VersionUpdate).Convert(r => "v" + r));
            // The update version text is visible only while UpdateAvailable is true; the icon
            // beside it takes its image from IconUpdate.
            newVersionLabel.BindDataContext(c => c.Visible, (global::Commands.ViewModels.PackageInformation m) => m.UpdateAvailable);

            var installedStatusIcon = new Eto.Forms.ImageView
            {
                Width = 16,
            };
            installedStatusIcon.BindDataContext(c => c.Image, (global::Commands.ViewModels.PackageInformation m) => m.IconInstalled);

            var updateStatusIcon = new Eto.Forms.ImageView
            {
                Width = 16,
            };
            updateStatusIcon.BindDataContext(c => c.Image, (global::Commands.ViewModels.PackageInformation m) => m.IconUpdate);

            // The description item is set to expand, so extra height goes to it rather than to the
            // name.
            var detailsStack = new Eto.Forms.StackLayout
            {
                Padding = 5,
                Items = { nameLabel, new Eto.Forms.StackLayoutItem(descLabel, true) }
            };

            // Each row pairs a version label with its status icon; the trailing null row takes up
            // leftover height so both rows stay at the top.
            var version_layout = new Eto.Forms.TableLayout()
            {
                Spacing = new Eto.Drawing.Size(10, 5),
                Rows =
                {
                    new Eto.Forms.TableRow(versionLabel, installedStatusIcon),
                    new Eto.Forms.TableRow(newVersionLabel, updateStatusIcon),
                    null
                }
            };

            this.Items.Add(iconView);
            // The details column is the only expanding item, so width left over by the icon and
            // the version table goes to the text.
            this.Items.Add(new Eto.Forms.StackLayoutItem(detailsStack, true));
            this.Items.Add(version_layout);

            Orientation = Eto.Forms.Orientation.Horizontal;
            Spacing = 5;
            Padding = 10;
            // A fixed width of 410 gives the word-wrapped description a width to wrap against.
            Width = 410;
        }
    }
}
