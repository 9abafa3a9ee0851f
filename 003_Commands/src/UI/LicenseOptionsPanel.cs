/*
 * A panel listing the licenses from a LicenseOptionsViewModel's collection, one row per license
 * with an icon, title, type, serial number and four action buttons. InitLicenseList clears and
 * rebuilds the whole stack, initializing the collection first, so calling it again refreshes the
 * list. Each row's layout has its License as DataContext, so texts and button visibility are bound
 * one way to that License's properties. Button clicks call the matching License methods. On
 * Windows a heading comes first, and a message label is shown when no license row is added.
 */
using Commands.ViewModels;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI
{
  class LicenseOptionsPanel : Panel
  {
    public LicenseOptionsPanel()
    {
      // The view model is created here and becomes the DataContext; InitLicenseList reads the
      // collection back from it.
      DataContext = new LicenseOptionsViewModel();

      Padding = new Padding(4, 4);
      Layout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Spacing = 4
      };

      InitLicenseList();

      Content = Layout;
    }

    /// <summary>
    /// The vertical stack that holds every row; it is also set as the panel's Content.
    /// </summary>
    private StackLayout Layout { get; }

    internal void InitLicenseList()
    {
      // Existing rows are cleared so repeated calls don't duplicate entries.
      Layout.Items.Clear();

      var licenseCollection = (DataContext as LicenseOptionsViewModel)?.LicenseCollection;
      // The collection is initialized before it is enumerated on every rebuild; if DataContext is
      // not a LicenseOptionsViewModel, the collection is null and only the empty message is added.
      licenseCollection?.Initialize();

      if (HostUtils.RunningOnWindows)
        Layout.Items.Add(LabelSeparatorItem(Localization.LocalizeString("Licenses", 606)));

      // Item count after the optional heading (1 on Windows, 0 elsewhere), used below to tell
      // whether any license row was added.
      var itemsAdded = Layout.Items.Count;

      if (licenseCollection != null)
      {
        foreach (License license in licenseCollection)
        {
          if (license == null)
            continue;

          Layout.Items.Add(LicenseItem(license));
          // Each license row is followed by a divider, including the last row.
          Layout.Items.Add(SeparatorItem());
        }
      }

      // True when no license rows were added; e.g. on Windows the count is still 1, so the message
      // appears below the heading.
      if (Layout.Items.Count == itemsAdded)
        Layout.Items.Add(new Label { Text = Localization.LocalizeString("There are no licenses to display", 1851) });
    }

    private static StackLayoutItem SeparatorItem()
    {
      return new StackLayoutItem(new Divider(), HorizontalAlignment.Stretch);
    }

    private static StackLayoutItem LabelSeparatorItem(string text)
    {
      return new StackLayoutItem(new LabelSeparator { Text = text }, HorizontalAlignment.Stretch);
    }

    private static StackLayoutItem LicenseItem(License license)
    {
      var mainLayout = new StackLayout
      {
        DataContext = license,
        Orientation = Orientation.Horizontal,
        Padding = new Padding(4),
        Spacing = 4
      };

      // A container style that left-aligns the text of Labels within this row.
      mainLayout.Styles.Add<Label>(null, l => { l.TextAlignment = TextAlignment.Left; });

      var icon = new ImageView
      {
        Image = license.ProductIcon
      };

      var licenseLabel = new Label();
      // Binds through the DataContext inherited from mainLayout, so the title follows LicenseTitle
      // one way.
      licenseLabel.BindDataContext(c => c.Text, (License m) => m.LicenseTitle, DualBindingMode.OneWay);
      var font = licenseLabel.Font;
      // The title keeps the label's font family and decoration, but is bold and 2 larger.
      licenseLabel.Font = new Font(font.Family, font.Size + 2.0f, FontStyle.Bold, font.FontDecoration);

      // The serial number is shown in a read-only, borderless text box 380 wide rather than in a
      // label.
      var serialTextBox = new TextBox
      {
        ShowBorder = false,
        ReadOnly = true,
        Width = 380
      };

      if (HostUtils.RunningOnOSX)
        serialTextBox.BackgroundColor = SystemColors.WindowBackground;

      else if (HostUtils.RunningOnWindows)
        // TextBox(Read-Only) shows up with an OPAQUE black background in Eto.
        // The below gets rid of it.
        serialTextBox.BackgroundColor = new Color(240f, 240f, 240f, 0f);

      serialTextBox.BindDataContext(c => c.Text, (License m) => m.SerialNumber, DualBindingMode.OneWay);

      var licenseTypeLabel = new Label();
      licenseTypeLabel.BindDataContext(c => c.Text, (License m) => m.LicenseType, DualBindingMode.OneWay);

      var buyButton = new Button();
      // Click handlers call the captured license directly; bindings drive only the captions and
      // visibility.
      buyButton.Click += (sender, e) => license.BuyButtonClicked();
      buyButton.TextBinding.BindDataContext((License m) => m.BuyButtonText, DualBindingMode.OneWay);
      // A button is hidden rather than disabled when its Enabled property on the License is false.
      buyButton.BindDataContext(c => c.Visible, (License m) => m.BuyButtonEnabled, DualBindingMode.OneWay);

      var checkOutButton = new Button();
      checkOutButton.Click += (sender, e) => license.CheckOutButtonClicked();
      checkOutButton.BindDataContext(c => c.Text, (License m) => m.CheckOutButtonText, DualBindingMode.OneWay);
      checkOutButton.BindDataContext(c => c.Visible, (License m) => m.CheckOutButtonEnabled, DualBindingMode.OneWay);

      var checkInButton = new Button();
      checkInButton.Click += (sender, e) => license.CheckInButtonClicked();
      checkInButton.BindDataContext(c => c.Text, (License m) => m.CheckInButtonText, DualBindingMode.OneWay);
      checkInButton.BindDataContext(c => c.Visible, (License m) => m.CheckInButtonEnabled, DualBindingMode.OneWay);

      var changeButton = new Button();
      changeButton.Click += (sender, e) => license.ChangeButtonClicked();
      changeButton.BindDataContext(c => c.Text, (License m) => m.ChangeButtonText, DualBindingMode.OneWay);
      changeButton.BindDataContext(c => c.Visible, (License m) => m.ChangeButtonEnabled, DualBindingMode.OneWay);

      var licenseButtonsLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        HorizontalContentAlignment = HorizontalAlignment.Left,
        Padding = new Padding(2),
        Spacing = 2,
        Items =
        {
          buyButton,
          checkOutButton,
          checkInButton,
          changeButton
        }
      };

      var licenseInfoLayout = new StackLayout
      {
        Orientation = Orientation.Vertical,
        Padding = new Padding(0),
        Spacing = 2,
        Items =
        {
          licenseLabel,
          licenseTypeLabel,
          serialTextBox,
          licenseButtonsLayout
        }
      };

      mainLayout.Items.Add(icon);
      mainLayout.Items.Add(licenseInfoLayout);

      // Stretch makes each license row fill the panel's width.
      return new StackLayoutItem(mainLayout, HorizontalAlignment.Stretch);
    }
  }
}
