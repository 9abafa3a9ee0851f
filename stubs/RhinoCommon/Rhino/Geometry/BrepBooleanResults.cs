// Stand-in for the results of one call of the host's solid Boolean.
using System.Linq;

namespace Rhino.Geometry
{
  public class BrepBooleanResults
  {
    internal BrepBooleanResults(BrepBooleanResult[] results, bool inputLost)
    {
      Results = results;
      SomethingHappened = inputLost || results.Any(r => r.Outcome == BrepBooleanOutcome.Modified);
    }
    /// <summary>True when the operation ran (an input that is consumed, leaving no result, is no failure).</summary>
    public bool Succeeded => Failures.Length == 0;
    /// <summary>Whether the tolerance was raised to get a result: the stand-in's engine needs no retry.</summary>
    public bool RaisedTolerance => false;
    public BrepBooleanResult[] Results { get; }
    /// <summary>Indices of first-set inputs the operation failed on.</summary>
    public int[] Failures { get; } = new int[0];
    /// <summary>True when some input was cut, merged or consumed.</summary>
    public bool SomethingHappened { get; }
  }
}
