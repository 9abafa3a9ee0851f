// Stand-in for the host's number getter.
namespace Rhino.Input.Custom
{
  public class GetNumber : GetBaseClass
  {
    double? m_lower, m_upper; bool m_lower_strict, m_upper_strict;
    public GetNumber() { }
    public void SetLowerLimit(double lowerLimit, bool strictlyGreaterThan) { m_lower = lowerLimit; m_lower_strict = strictlyGreaterThan; }
    public void SetUpperLimit(double upperLimit, bool strictlyLessThan) { m_upper = upperLimit; m_upper_strict = strictlyLessThan; }
    internal bool InLimits(double v)
    {
      if (m_lower.HasValue && (m_lower_strict ? v <= m_lower.Value : v < m_lower.Value)) return false;
      if (m_upper.HasValue && (m_upper_strict ? v >= m_upper.Value : v > m_upper.Value)) return false;
      return true;
    }
    public GetResult Get()
    {
      return Read(item =>
      {
        if (!TryParseNumber(item, out double v)) return GetResult.NoResult;
        if (!InLimits(v)) { RhinoApp.WriteLine("Number out of range: " + item); return GetResult.NoResult; }
        SetNumberResult(v);
        return GetResult.Number;
      });
    }
  }
}
