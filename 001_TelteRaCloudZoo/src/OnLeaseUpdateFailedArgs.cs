/*
 * Event arguments carrying a single lease token, assigned once by the constructor.
 */
using TelteRa.RhinoAccounts;
using System;

namespace TelteRa.CloudZoo
{
  public class OnLeaseUpdateFailedArgs : EventArgs
  {
    public OnLeaseUpdateFailedArgs(LeaseToken leaseToken)
    {
      LeaseToken = leaseToken;
    }

    public LeaseToken LeaseToken { get; private set; }
  }
}
