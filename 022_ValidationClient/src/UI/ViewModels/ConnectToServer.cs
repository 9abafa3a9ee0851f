using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step that checks the licensing service answers before anything is sent to it. When it does,
  /// the wizard goes on to NextStep (by default registration, or server validation when registration
  /// is skipped); when it does not, to the step that shows what cannot be reached.
  /// </summary>
  class ConnectToServer : BaseValidationStep
  {
    public ConnectToServer(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public ConnectToServer(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Connecting");
      Text = LocalizeString("Connecting to the license server...\n\nPlease wait...");
      // The step moves on by itself.
      NextButtonText = string.Empty;
    }

    public BaseValidationStep NextStep { get; set; }

    public override async void OnShown()
    {
      NetworkDiagnosticsResult diagnostics = null;
      try
      {
        diagnostics = await NetworkDiagnostics.RunAsync();
      }
      catch (Exception exception)
      {
        Util.Log("NetworkDiagnostics failed\n{0}", NetworkFailure.FromException(exception).Details);
      }

      if (diagnostics == null || !diagnostics.ApiReachable)
      {
        // The step that explains shows this result instead of testing again.
        UiModel.NetworkDiagnostics = diagnostics;
        Controller.Push(new ServerNotFoundStep(UiModel));
        return;
      }

      Controller.Push(NextStep ?? (UiModel.SkipRegistration ? (BaseValidationStep)new ValidateWithServer(UiModel) : new Registration1(UiModel)));
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_searchingPng, new Size(64, 64)) };
      var label = new Label { Text = Text, TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(60, 50, 0, 20) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      return new TableLayout(new TableRow(layout), null, new TableRow(new ProgressBar { Indeterminate = true })) { Spacing = new Size(8, 8) };
    }
  }
}
