// Stand-in for the host's integer getter.
using System.Globalization;

namespace Rhino.Input.Custom
{
  public class GetInteger : GetBaseClass
  {
    int? m_lower, m_upper; bool m_lower_strict, m_upper_strict;
    public GetInteger() { }
    public void SetLowerLimit(int lowerLimit, bool strictlyGreaterThan) { m_lower = lowerLimit; m_lower_strict = strictlyGreaterThan; }
    public void SetUpperLimit(int upperLimit, bool strictlyLessThan) { m_upper = upperLimit; m_upper_strict = strictlyLessThan; }
    public new int Number() { return (int)base.Number(); }
    public GetResult Get()
    {
      return Read(item =>
      {
        if (!int.TryParse(item, NumberStyles.Integer, CultureInfo.InvariantCulture, out int v)) return GetResult.NoResult;
        if (m_lower.HasValue && (m_lower_strict ? v <= m_lower.Value : v < m_lower.Value)) { RhinoApp.WriteLine("Number out of range: " + item); return GetResult.NoResult; }
        if (m_upper.HasValue && (m_upper_strict ? v >= m_upper.Value : v > m_upper.Value)) { RhinoApp.WriteLine("Number out of range: " + item); return GetResult.NoResult; }
        SetNumberResult(v);
        return GetResult.Number;
      });
    }
  }
}
