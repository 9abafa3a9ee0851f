using Eto.Forms;
using Rhino.PlugIns;
using ValidationClient.Controllers;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Models
{
  /// <summary>Everything the wizard steps share: the licence being set up, the user, the discovery answers and the wizard's state.</summary>
  public class LicenseUiModel
  {
    public LicenseUiModel(ZooClientParameters zooClientParameters)
    {
      ZooClientParameters = zooClientParameters;
    }

    public ZooClientParameters ZooClientParameters { get; set; }
    public LicenseModel License { get; set; } = new LicenseModel();
    public LicenseModel ExistingLicense { get; set; } = new LicenseModel();
    public RegistrationModel Registration { get; set; } = new RegistrationModel();

    public LicenseDiscoveryStatus LicenseDiscoveryStatus { get; set; }
    public LicenseDiscoveryUserParameters UserParameters { get; set; } = new LicenseDiscoveryUserParameters();
    internal NetworkDiagnosticsResult NetworkDiagnostics { get; set; }

    /// <summary>The wizard that shows the steps (set by the wizard form).</summary>
    public WizardController Controller { get; set; }
    public BaseValidationStep InitialStep { get; set; }
    public Control ParentWindow { get; set; }
    public LicenseUiModelResult Result { get; set; }
    public string ErrorMessage { get; set; } = string.Empty;

    public int DiscoveryRetries { get; set; }
    public int CannotConnectShownCount { get; set; }
    public bool CalledFromZoo { get; set; }
    /// <summary>The product's check that a Zoo server answers (by host name); none given: no server passes.</summary>
    public System.Func<string, bool> CanPingZooServer { get; set; }
    public bool ChangeLicense { get; set; }
    public bool ChangeLicenseFloatLicense { get; set; }
    public bool ChangeLicenseShown { get; set; }
    public bool OfferCloudZooOnly { get; set; }
    public bool ShowDiscoveryEnterKey { get; set; }
    public bool ShowEulaAgreements { get; set; } = true;
    public bool ShowRemoveLicenseButton { get; set; }
    public bool SkipLoginPrompt { get; set; }
    public bool SkipRegistration { get; set; }
    public bool StartDiscoveryAtNetworkStep { get; set; }
    public bool TryNetworkConnectionAgain { get; set; }
    public bool ValidateOffline { get; set; }
    public bool ViewerModeOnly { get; set; }
    public ZooDetectionMethod ZooDetectionMethod { get; set; }
    public string ZooServerName { get; set; } = string.Empty;

    /// <summary>Takes the licence data the key check read.</summary>
    public void SetLicenseData(LicenseData data)
    {
      if (data == null) return;
      License.Data.ProductLicense = data.ProductLicense ?? License.Data.ProductLicense;
      License.Data.DateToExpire = data.DateToExpire;
    }
  }
}
