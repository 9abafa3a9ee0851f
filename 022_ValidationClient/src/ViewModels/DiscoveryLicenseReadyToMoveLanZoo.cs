/*
 * Builds the wizard page shown when the license sits on a license server, with two ways to move
 * it. "Float license on multiple computers" pushes a RhinoAccountsNetworkActivityStep at once.
 * "Lock to this computer" first asks for OK/Cancel confirmation and only then pushes a
 * ConnectToServer step. Both new steps get the same UiModel, so any state they change is shared
 * with this page.
 */
using Eto.Drawing;
using Eto.Forms;
using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Runtime;
using Rhino.UI;
using System.Linq;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.ViewModels
{
  class DiscoveryLicenseReadyToMoveLanZoo : BaseValidationStep
  {
    /// <summary>
    /// Chains to the one-argument constructor first, so title and button setup run before nextStep
    /// is stored.
    /// </summary>
    public DiscoveryLicenseReadyToMoveLanZoo(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;
    public DiscoveryLicenseReadyToMoveLanZoo(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      Title = LocalizeString("Move Your License");
      BackButtonText = DefaultBackButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    /// <summary>
    /// The page is stacked vertically in this order: an image and message row, two separately
    /// padded button rows, and an empty filler row that takes the spare height.
    /// </summary>
    public override Control GetMainContent()
    {
      var imageView = new ImageView { Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_readyToMovePng, new Size(64, 64)) };
      var statusLabel = new Label{Text = LocalizeString("Your license is in a LAN Zoo server, but you can put it here if you want."), Font = Rhino.UI.Fonts.HeadingFont.ToEto(), Wrap = WrapMode.Word, VerticalAlignment = VerticalAlignment.Center, TextAlignment = TextAlignment.Left};
      var tableLayout = new TableLayout{ Spacing = new Size(8, 8), Padding = new Padding(10, 50, 10, 10) };
      // The label cell scales and the image cell does not, so the 64x64 icon keeps its size while
      // the message takes the remaining width and wraps by word.
      tableLayout.Rows.Add(
        new TableRow(
          new TableCell(imageView) { ScaleWidth = false },
          new TableCell(statusLabel) { ScaleWidth = true }
        ) { ScaleHeight = true });

      var icon = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToAccountPng, new Size(24, 24));
      var float_on_multiple_button = new Button { Text = LocalizeString("Float license on multiple computers"), Image = icon };
      // Each click builds a fresh step instance, so repeated clicks never reuse an earlier page's
      // state.
      float_on_multiple_button.Click += (sender, args) => { Controller.Push(new RhinoAccountsNetworkActivityStep(UiModel)); };

      var icon_lock = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToComputerPng, new Size(24, 24));
      // The device name is placed into the localized template after lookup, so translations must
      // keep the {0} placeholder.
      var assign_this_computer_button = new Button { Text = string.Format(LocalizeString("Lock to this computer '{0}'"), HostUtils.DeviceName), Image = icon_lock };
      assign_this_computer_button.Click += (sender, args) =>
      {
        // Only OK goes on; Cancel or closing the dialog returns without pushing, so the license is
        // left where it is.
        if (Dialogs.ShowMessage(null,  LocalizeString("This will remove your license from the LAN Zoo"), LocalizeString("Warning"), ShowMessageButton.OKCancel, ShowMessageIcon.Information, ShowMessageDefaultButton.Button1) != ShowMessageResult.OK) return;
        Controller.Push(new ConnectToServer(UiModel));
      };

      // Each button gets its own layout with 30 horizontal padding, which indents it relative to
      // the icon row above.
      var TableLayout1 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(30, 10) };
      TableLayout1.Rows.Add(new TableRow(new TableCell(float_on_multiple_button) { ScaleWidth = false }));

      var tableLayout2 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(30, 10) };
      tableLayout2.Rows.Add(new TableRow(new TableCell(assign_this_computer_button) { ScaleWidth = false }));

      var masterTableLayout = new TableLayout { Spacing = new Size(8, 8) };
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout) { ScaleWidth = false }));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(TableLayout1) { ScaleWidth = false }));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout2) { ScaleWidth = false }));
      // ScaleHeight on this empty row absorbs extra vertical space, keeping the content pinned to
      // the top.
      masterTableLayout.Rows.Add(new TableRow(new TableCell(new Label()) { ScaleWidth = false }) { ScaleHeight = true });
      return masterTableLayout;
    }
  }
}
