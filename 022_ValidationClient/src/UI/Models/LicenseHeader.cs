using System;

namespace ValidationClient.UI.Models
{
  /// <summary>What a licence is for: the plug-in and product, this licence's id and build type.</summary>
  public class LicenseHeader
  {
    public Guid PluginId { get; set; }
    public Guid ProductId { get; set; }
    public Guid LicenseId { get; set; }
    public LicenseBuildType BuildType { get; set; }
  }
}
