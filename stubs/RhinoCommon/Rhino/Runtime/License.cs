// Stand-in for one licence the host's licence manager holds; the licence service stand-in always
// refuses, so every action on a licence is refused.
namespace Rhino.Runtime
{
  public class License
  {
    internal License(string title, string licenseType, string serialNumber) { LicenseTitle = title; LicenseType = licenseType; SerialNumber = serialNumber; }
    public Eto.Drawing.Image ProductIcon => null;
    public string LicenseTitle { get; }
    public string LicenseType { get; }
    public string SerialNumber { get; }
    public string BuyButtonText => "Buy";
    public bool BuyButtonEnabled => false;
    public string CheckOutButtonText => "Check Out";
    public bool CheckOutButtonEnabled => false;
    public string CheckInButtonText => "Check In";
    public bool CheckInButtonEnabled => false;
    public string ChangeButtonText => "Change";
    public bool ChangeButtonEnabled => false;
    public void BuyButtonClicked() { Refuse(); }
    public void CheckOutButtonClicked() { Refuse(); }
    public void CheckInButtonClicked() { Refuse(); }
    public void ChangeButtonClicked() { Refuse(); }
    static void Refuse() { RhinoApp.WriteLine("The licence service refused the request."); }
  }
}
