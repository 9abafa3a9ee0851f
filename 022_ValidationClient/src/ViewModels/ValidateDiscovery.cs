/*
 * Runs license discovery when the page is shown and routes to the next step based on the result,
 * showing a spinner while it waits. OnShown first checks the registration email. It then fetches
 * user parameters and the discovery result on background tasks and stores the result on
 * UiModel.LicenseDiscoveryStatus for later steps to read. A cloudzoo device leads to the login
 * step, and a zoo device with known hosts leads to the zoo server step. Every other outcome leads
 * to the not-found dialog.
 */
using System.Linq;
using System.Threading.Tasks;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.ViewModels
{
  class ValidateDiscovery : BaseValidationStep
  {
    public ValidateDiscovery(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("Discovering Your Licenses", 592);
      Text = Localization.LocalizeString("Please wait...", 28);
    }
    
    public override async void OnShown()
    {
      // If the email addresses do not match or are empty, the EULA agreement is reset and the user
      // is sent back to the start of discovery.
      if (!UiModel.Registration.EmailAddressesMatchAndAreNotEmpty(out _))
      {
        // Somehow email credential is empty.
        AgreesToEula = false;
        UiModel.ShowEulaAgreements = true;
        Controller.Push(new BeginLicenseDiscovery(UiModel));
        return;
      }

      // The lookups run on the thread pool. ConfigureAwait(true) resumes on the captured context,
      // so the Controller calls after each await run where OnShown started.
      var user_parameters = await Task.Run(() =>
        {
          var params1 = LicenseDiscovery.GetUserParameters(UiModel, out _);
          return params1;
        })
        .ConfigureAwait(true);
      if (user_parameters == null)
      {
        Controller.Push(new DiscoveryNotFoundDialog(UiModel));
        return;
      }

      var discovery = await Task.Run(() => LicenseDiscovery.DiscoverLicense(user_parameters)).ConfigureAwait(true);

      // The result is stored before branching, even when null, so whichever step is pushed sees
      // this run's result.
      UiModel.LicenseDiscoveryStatus = discovery;
      if (discovery == null)
        Controller.Push(new DiscoveryNotFoundDialog(UiModel));
      else if (!discovery.Success || !discovery.Data.Discovered)
      {
        Controller.Push(new DiscoveryNotFoundDialog(UiModel));
      }
      else
      {
        if (discovery.Success && discovery.Data.Discovered)
        {
          // Only the first discovered device is tested: Select maps each device to a bool and
          // FirstOrDefault takes the first, giving false for an empty list. For example, devices
          // [zoo, cloudzoo] give false here.
          if (discovery.Data.DiscoveredOnDevices.ToList()
                       .Select(c => c.DeviceType.ToLowerInvariant().Equals("cloudzoo")).FirstOrDefault())
          {
            Controller.Push(new DiscoveryFoundLicenseLogin(UiModel));
            return;
          }

          // Needs both a device of type zoo at any position, matched case-insensitively, and at
          // least one zoo host.
          if (discovery.Data.DiscoveredOnDevices.Where(c => c.DeviceType.ToLowerInvariant().Equals("zoo")).ToList().Any()
              && discovery.Data.ZooHosts.Any())
          {
            Controller.Push(new DiscoveryFoundZooServer(UiModel));
            return;
          }
        }

        Controller.Push(new DiscoveryNotFoundDialog(UiModel));
      }
    }

    public override Control GetMainContent()
    {       
      var icon_main = new ImageView {Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_searchingPng, new Size(64, 64))};

      var lbl_looking = new Label {Text = Localization.LocalizeString("Looking for your licenses...\n\nPlease wait...", 28)};
      var tbl_description = new TableLayout
                                {                                  
                                    Spacing = new Size(8, 8),
                                    Padding = new Padding(0, 50, 0, 20)
                                }; 
      tbl_description.Rows.Add(new TableRow
                                {
                                  Cells = {
                                    new TableCell(new Label(), true),
                                    new TableCell(icon_main, false),
                                    new TableCell(lbl_looking, false),
                                    new TableCell(new Label(), true)
                                  }
                                });

      // Measured once, as the unwrapped width of the text in the label's font.
      var text_width = lbl_looking.Font.MeasureString(lbl_looking.Text).Width;
      tbl_description.SizeChanged +=
        (sender, args) =>
        {
          // The width left for the label is the table width minus horizontal padding, the 64-pixel
          // icon, and three gaps between four cells. For example, a width of 400 with padding 0
          // and spacing 8 gives 400 − 0 − 64 − 24 = 312. Longer text is clamped to 312, and
          // shorter text is reset to -1 so it sizes to its content.
          var available_width = tbl_description.Width - tbl_description.Padding.Horizontal - 64 - 3 * tbl_description.Spacing.Width;
          if (available_width > 0)
          {
            if(text_width > available_width)
              lbl_looking.Width = available_width;
            else
              lbl_looking.Width = -1;
          }
        };       
      
      // The null row between the two rows acts as a scaling spacer, which pushes the indeterminate
      // progress bar to the bottom.
      var wrapBody = new TableLayout(new TableRow(tbl_description), null,
          new TableRow( new ProgressBar {Indeterminate = true}))
        {Spacing = new Size(8, 8)};
      return wrapBody;
    }
  }
}
