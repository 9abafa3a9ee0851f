// Stand-in for the host's Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo (the host's spelling): progress of an account sign-in.
using System.Collections.Generic;

namespace Rhino.Runtime.RhinoAccounts
{
  public class RhinoAccoountsProgressInfo
  {
    public RhinoAccoountsProgressInfo(ProgressState state, Dictionary<object, object> metadata = null)
    {
      State = state;
      Metadata = metadata ?? new Dictionary<object, object>();
    }

    public ProgressState State { get; }

    public Dictionary<object, object> Metadata { get; }
  }
}
