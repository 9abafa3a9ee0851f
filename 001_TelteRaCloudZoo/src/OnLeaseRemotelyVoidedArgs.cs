/*
 * Event arguments pairing a lease token with an ExceptionInfo; both are assigned only in the
 * constructor and have private setters.
 */
using TelteRa.RhinoAccounts;
using System;

namespace TelteRa.CloudZoo
{
  public class OnLeaseRemotelyVoidedArgs : EventArgs
  {
    public OnLeaseRemotelyVoidedArgs(LeaseToken leaseToken, ExceptionInfo exception)
    {
      LeaseToken = leaseToken;
      ExceptionInfo = exception;
    }

    public LeaseToken LeaseToken { get; private set; }

    public ExceptionInfo ExceptionInfo { get; private set; }
  }
}
