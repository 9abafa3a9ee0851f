// Stand-in for the older host API's interval.
namespace RMA.OpenNURBS
{
  public class OnInterval : IOnInterval
  {
    public double[] m_t = new double[2];
    public OnInterval() { }
    public OnInterval(double t0, double t1) { m_t[0] = t0; m_t[1] = t1; }
    public OnInterval(IOnInterval other) { m_t[0] = other is OnInterval o ? o.m_t[0] : other.Min(); m_t[1] = other is OnInterval p ? p.m_t[1] : other.Max(); }
    public void Set(double t0, double t1) { m_t[0] = t0; m_t[1] = t1; }
    public double Min() { return System.Math.Min(m_t[0], m_t[1]); }
    public double Max() { return System.Math.Max(m_t[0], m_t[1]); }
    public double Length() { return m_t[1] - m_t[0]; }
    public double Mid() { return 0.5 * (m_t[0] + m_t[1]); }
    public double ParameterAt(double normalizedParameter) { return m_t[0] + normalizedParameter * (m_t[1] - m_t[0]); }
    public double NormalizedParameterAt(double t) { double l = Length(); return l == 0 ? 0 : (t - m_t[0]) / l; }
    public bool IsIncreasing() { return m_t[0] < m_t[1]; }
    public bool IsDecreasing() { return m_t[0] > m_t[1]; }
    public bool IsEmptySet() { return m_t[0] == OnUtil.On_UNSET_VALUE && m_t[1] == OnUtil.On_UNSET_VALUE; }
    public bool Includes(double t) { return t >= Min() && t <= Max(); }
  }
}
