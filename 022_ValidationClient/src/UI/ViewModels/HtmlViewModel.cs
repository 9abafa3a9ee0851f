using System;
using Eto.Forms;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>A step that shows a web page (the licence agreement, the privacy policy); Back returns.</summary>
  class HtmlViewModel : BaseValidationStep
  {
    public HtmlViewModel(LicenseUiModel uiModel, string title, string url) : base(uiModel)
    {
      Title = LocalizeString(title);
      Url = url;
      NextButtonText = string.Empty;
      BackButtonText = DefaultBackButtonText;
    }

    public string Url { get; }

    public override Control GetMainContent() => new WebView { Url = new Uri(Url) };
  }
}
