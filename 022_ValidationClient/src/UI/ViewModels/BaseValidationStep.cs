using System.ComponentModel;
using System.Runtime.CompilerServices;
using Eto.Forms;
using ValidationClient.Controllers;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// One step of the validation wizard: its title, text and button captions, the content it shows,
  /// and what Next, Back and the link do. An empty Next caption means Next is not offered.
  /// </summary>
  public abstract class BaseValidationStep : INotifyPropertyChanged
  {
    public static string DefaultNextButtonText => Rhino.UI.Localization.LocalizeString("Next", 605);
    public static string DefaultBackButtonText => Rhino.UI.Localization.LocalizeString("Back", 606);

    /// <summary>How message texts are aligned in the steps.</summary>
    public static TextAlignment MessageTextAlignment => TextAlignment.Left;

    protected BaseValidationStep(LicenseUiModel uiModel)
    {
      UiModel = uiModel;
    }

    public LicenseUiModel UiModel { get; }

    public WizardController Controller => UiModel.Controller;

    public RegistrationModel Registration => UiModel.Registration;

    /// <summary>Whether the wizard has a step to go back to.</summary>
    public bool CanGoBack => Controller != null && Controller.CanPop;

    /// <summary>The email address the user types (the registration's).</summary>
    public string Email
    {
      get => Registration.EmailAddress;
      set { Registration.EmailAddress = value; RaisePropertyChanged(); }
    }

    string m_title = string.Empty, m_text = string.Empty, m_link_text = string.Empty;
    string m_next = DefaultNextButtonText, m_back = string.Empty;
    bool m_agrees, m_show_options;

    public string Title { get => m_title; set { m_title = value; RaisePropertyChanged(); } }
    public string Text { get => m_text; set { m_text = value; RaisePropertyChanged(); } }
    public string LinkText { get => m_link_text; set { m_link_text = value; RaisePropertyChanged(); } }
    public string NextButtonText { get => m_next; set { m_next = value; RaisePropertyChanged(); } }
    public string BackButtonText { get => m_back; set { m_back = value; RaisePropertyChanged(); } }
    public bool AgreesToEula { get => m_agrees; set { m_agrees = value; RaisePropertyChanged(); } }
    public bool ShowDiscoveryModeOptions { get => m_show_options; set { m_show_options = value; RaisePropertyChanged(); } }

    /// <summary>What the step shows: by default its text.</summary>
    public virtual Control GetMainContent() => new Label { Text = Text, TextAlignment = MessageTextAlignment, Wrap = WrapMode.Word };

    protected static string LocalizeString(string english) => Rhino.UI.Localization.LocalizeString(english, -1);

    /// <summary>Called when the step is shown.</summary>
    public virtual void OnShown() { }

    /// <summary>False keeps the wizard on this step.</summary>
    public virtual bool OnNextButtonClicked() => true;

    /// <summary>False keeps the wizard on this step.</summary>
    public virtual bool OnBackButtonClicked() => true;

    public virtual void OnLinkClicked() { }

    /// <summary>The step Next goes to; null when the step moved on by itself or there is none.</summary>
    public virtual BaseValidationStep GetNextStep() => null;

    public event PropertyChangedEventHandler PropertyChanged;

    protected void RaisePropertyChanged([CallerMemberName] string propertyName = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
  }
}
