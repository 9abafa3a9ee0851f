using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.Views;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step shown when the licensing service refused to validate the key: the service's reason and
  /// what the user can do next. Steps for particular refusals derive from it.
  /// </summary>
  class ValidationFailedViewModelBase : BaseValidationStep
  {
    public ValidationFailedViewModelBase(LicenseUiModel uiModel, ValidationErrorResponse errorResponse) : base(uiModel)
    {
      ErrorResponse = errorResponse ?? new ValidationErrorResponse();
      Title = LocalizeString("Validation Failed");
      Text = ErrorResponse.message ?? string.Empty;
      NextButtonText = string.Empty;
      BackButtonText = DefaultBackButtonText;
    }

    public ValidationErrorResponse ErrorResponse { get; }

    protected BulletListLayout CreateBulletListLayout() => new BulletListLayout { Spacing = new Size(8, 8) };

    /// <summary>Signing in to the account closes the wizard with the CloudZoo result; the sign-in follows.</summary>
    protected void OnLoginAsSomeoneElseClicked(object sender, EventArgs e)
    {
      UiModel.Result = LicenseUiModelResult.CloudZoo;
      Controller.Close();
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_errorIconPng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var options = CreateBulletListLayout();
      options.AddItem(LocalizeString("Enter a different license key"), (sender, e) => Controller.Push(new EnterLicenseKey(UiModel)));
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      layout.Rows.Add(new TableRow(new TableCell(new Label()), new TableCell(options, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }
  }
}
