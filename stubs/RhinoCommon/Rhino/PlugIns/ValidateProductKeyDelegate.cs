// Stand-in for the host's Rhino.PlugIns.ValidateProductKeyDelegate: a product's own check of a licence key.
namespace Rhino.PlugIns
{
  public delegate ValidateResult ValidateProductKeyDelegate(string licenseKey, out LicenseData licenseData);
}
