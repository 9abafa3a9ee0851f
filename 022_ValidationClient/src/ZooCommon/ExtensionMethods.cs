using Rhino.PlugIns;
using ValidationClient.UI.Models;

namespace ZooCommon
{
  /// <summary>Helpers the Zoo client adds to the licence models.</summary>
  public static class ExtensionMethods
  {
    /// <summary>Takes what the product's key check read from the key into the licence.</summary>
    public static void CopyPluginLicenseData(this LicenseModel license, LicenseData data, ZooClientParameters parameters)
    {
      if (data == null) return;
      license.Header.ProductId = parameters.ProductGuid;
      license.Product = data.ProductTitle ?? parameters.ProductTitle;
      license.SerialNo = data.SerialNumber ?? license.SerialNo;
      license.Data.ProductLicense = data.ProductLicense ?? license.Data.ProductLicense;
      license.Data.DateToExpire = data.DateToExpire;
    }
  }
}
