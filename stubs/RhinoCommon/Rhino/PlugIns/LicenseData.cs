// Stand-in for the host's Rhino.PlugIns.LicenseData: what a product's key check reads from a key.
using System;

namespace Rhino.PlugIns
{
  public class LicenseData
  {
    public string ProductLicense { get; set; }
    public string SerialNumber { get; set; }
    public string ProductTitle { get; set; }
    public DateTime? DateToExpire { get; set; }
  }
}
