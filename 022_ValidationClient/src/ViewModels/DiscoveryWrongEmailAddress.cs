/*
 * Builds the wizard page shown when the entered email doesn't match the license key: a heading
 * with an image, then two buttons. "Try a different email" pushes a new BeginLicenseDiscovery and
 * "Forgot validation email..." pushes DiscoveryForgotEmail. Both are built on the same UiModel, so
 * the values already on it are passed to whichever step comes next. The constructor marks the EULA
 * as agreed and turns on ShowDiscoveryModeOptions before either button can be used.
 */
using ValidationClient.UI.Models;
using Rhino.Resources;
using Rhino.UI;
using ValidationClient.UI.Views;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.ViewModels
{
  class DiscoveryWrongEmailAddress : BaseValidationStep
  {
    /// <summary>
    /// Chains to the single-argument constructor so every flag and the title are set before
    /// NextStep is stored.
    /// </summary>
    public DiscoveryWrongEmailAddress(LicenseUiModel uiModel, BaseValidationStep nextStep)
      : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryWrongEmailAddress(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = Rhino.UI.Localization.LocalizeString("Wrong Email Address", 588);
      BackButtonText = DefaultBackButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      var warningImage = new Eto.Forms.ImageView
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_wrongEmailPng, new Eto.Drawing.Size(64, 64))
      };

      var label = Rhino.UI.Localization.LocalizeString("The email you entered doesn't match our records for the license key you entered.", 589);
      // The heading font and word wrap let the long message span several lines beside the image.
      var textLayout = new Eto.Forms.Label
      {
        Wrap = Eto.Forms.WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = label,
        VerticalAlignment = Eto.Forms.VerticalAlignment.Top,
      };

      var firstLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
        Padding = new Eto.Drawing.Padding(0, 50, 0, 20)
      };
      // The second TableCell argument (true) gives the text the spare width. ScaleHeight gives
      // this row the spare height of firstLayout.
      firstLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(warningImage), new Eto.Forms.TableCell(textLayout, true))
      {
        ScaleHeight = true
      });

      var anotherEmailImage = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_emailPng, new Eto.Drawing.Size(24, 24));
      var anotherEmailButton = new Eto.Forms.Button
      {
        Text = Rhino.UI.Localization.LocalizeString("Try a different email", 590),
        Image = anotherEmailImage
      };
      // Starts discovery again from the beginning with the current UiModel.
      anotherEmailButton.Click += (sender, args) =>
      {
        Controller.Push(new BeginLicenseDiscovery(UiModel));
      };

      // TryGet is called without a size here, unlike the 24x24 request above, so this icon uses
      // whatever size that overload returns.
      var forgotEmailImage = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_sendemailPng);
      var forgotEmailButton = new Eto.Forms.Button
      {
        Text = Rhino.UI.Localization.LocalizeString("Forgot validation email...", 596),
        Image = forgotEmailImage
      };
      forgotEmailButton.Click += (sender, args) =>
      {
        Controller.Push(new DiscoveryForgotEmail(UiModel));
      };

      // The buttons sit in their own layout with 40-pixel horizontal padding, stacked one per row.
      var secondLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
        Padding = new Eto.Drawing.Padding(40, 8)
      };
      secondLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(anotherEmailButton)));
      secondLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(forgotEmailButton)));

      var tableLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
      };
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(firstLayout)));
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(secondLayout)));
      // An empty label in a height-scaling row takes up the leftover space so both layouts stay at
      // the top.
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(new Eto.Forms.Label())) { ScaleHeight = true });
      return tableLayout;
    }
  }
}
