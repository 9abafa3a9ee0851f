// Stand-in for the host's Rhino.PlugIns.LicenseCapabilities: what a licensed product supports.
namespace Rhino.PlugIns
{
  [System.Flags]
  public enum LicenseCapabilities
  {
    NoCapabilities = 0,
    SupportsRhinoAccounts = 0x100,
    FloatingLicenseAssignment = 0x200,
    eol = 0x400,
  }
}
