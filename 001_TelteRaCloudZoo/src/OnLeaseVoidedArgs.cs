/*
 * Event arguments naming a product by its Guid plus title, version and type strings; unlike the
 * other lease arguments, it carries no lease token.
 */
using System;

namespace TelteRa.CloudZoo
{
  public class OnLeaseVoidedArgs : EventArgs
  {
    public OnLeaseVoidedArgs(Guid productId, string productTitle, string productVersion, string productType)
    {
      ProductId = productId;
      ProductTitle = productTitle;
      ProductVersion = productVersion;
      ProductType = productType;
    }
    public Guid ProductId { get; private set; }

    public string ProductTitle { get; private set; }

    public string ProductVersion { get; private set; }

    public string ProductType { get; private set; }
  }
}
