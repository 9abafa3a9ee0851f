using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;
using ZooCommon;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step shown when the licence expires soon: the days left, a link to buy a licence, and Next to
  /// enter another key.
  /// </summary>
  class LicenseExpiring : BaseValidationStep
  {
    public LicenseExpiring(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("License Expiring");
      Text = string.Format(LocalizeString("Your {0} license expires in {1} days."), uiModel.ZooClientParameters.ProductTitle, DaysLeft);
      LinkText = LocalizeString("Buy a license");
      NextButtonText = LocalizeString("Enter a license key");
    }

    /// <summary>Whole days until the licence expires (a part day counts as one), none when it has.</summary>
    public int DaysLeft
    {
      get
      {
        var expires = UiModel.License.Data.DateToExpire;
        if (!expires.HasValue) return 0;
        return Math.Max(0, (int)Math.Ceiling((expires.Value - Time.NtpDateTimeNow()).TotalDays));
      }
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_genericErrorIconPng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override void OnLinkClicked()
    {
      Dialogs.ShowBuyLicenseUi(UiModel.ZooClientParameters.ProductGuid);
    }

    public override BaseValidationStep GetNextStep() => new EnterLicenseKey(UiModel);
  }
}
