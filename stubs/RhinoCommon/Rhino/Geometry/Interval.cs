// Stand-in for the host's interval value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Interval : IEquatable<Interval>, IComparable<Interval>, Rhino.IEpsilonComparable<Interval>
  {
    double m_t0, m_t1;
    public Interval(double t0, double t1) { m_t0 = t0; m_t1 = t1; }
    public Interval(Interval other) { m_t0 = other.m_t0; m_t1 = other.m_t1; }

    public static Interval Unset => new Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue);

    public double T0 { get { return m_t0; } set { m_t0 = value; } }
    public double T1 { get { return m_t1; } set { m_t1 = value; } }
    public double this[int index]
    {
      get { return index == 0 ? m_t0 : index == 1 ? m_t1 : throw new IndexOutOfRangeException(); }
      set { if (index == 0) m_t0 = value; else if (index == 1) m_t1 = value; else throw new IndexOutOfRangeException(); }
    }
    public double Min => Math.Min(m_t0, m_t1);
    public double Max => Math.Max(m_t0, m_t1);
    public double Mid => 0.5 * (m_t0 + m_t1);
    public double Length => m_t1 - m_t0;
    public bool IsValid => RhinoMath.IsValidDouble(m_t0) && RhinoMath.IsValidDouble(m_t1);
    public bool IsIncreasing => m_t0 < m_t1;
    public bool IsDecreasing => m_t0 > m_t1;
    public bool IsSingleton => m_t0 == m_t1;

    public double ParameterAt(double normalizedParameter) { return m_t0 + normalizedParameter * (m_t1 - m_t0); }
    public Interval ParameterIntervalAt(Interval normalizedInterval) { return new Interval(ParameterAt(normalizedInterval.T0), ParameterAt(normalizedInterval.T1)); }
    /// <summary>Widens the interval by the value at both ends (a decreasing interval stays decreasing).</summary>
    public void Expand(double value)
    {
      if (m_t0 <= m_t1) { m_t0 -= value; m_t1 += value; }
      else { m_t0 += value; m_t1 -= value; }
    }
    public double NormalizedParameterAt(double intervalParameter)
    {
      double len = m_t1 - m_t0;
      return len == 0 ? 0 : (intervalParameter - m_t0) / len;
    }
    public bool IncludesParameter(double t) { return t >= Min && t <= Max; }
    public bool IncludesParameter(double t, bool strict) { return strict ? t > Min && t < Max : IncludesParameter(t); }
    public bool IncludesInterval(Interval other) { return IncludesParameter(other.m_t0) && IncludesParameter(other.m_t1); }
    public void Swap() { var t = m_t0; m_t0 = m_t1; m_t1 = t; }
    public void MakeIncreasing() { if (m_t0 > m_t1) Swap(); }
    public void Grow(double value)
    {
      if (m_t0 > m_t1) Swap();
      if (value < m_t0) m_t0 = value;
      if (value > m_t1) m_t1 = value;
    }
    public void Reverse() { m_t0 = -m_t0; m_t1 = -m_t1; Swap(); }

    /// <summary>The interval covering both; an unset interval is empty and adds nothing.</summary>
    public static Interval FromUnion(Interval a, Interval b)
    {
      if (!a.IsValid) return b;
      if (!b.IsValid) return a;
      return new Interval(Math.Min(a.Min, b.Min), Math.Max(a.Max, b.Max));
    }
    public static Interval FromIntersection(Interval a, Interval b)
    {
      double lo = Math.Max(a.Min, b.Min), hi = Math.Min(a.Max, b.Max);
      return lo > hi ? Unset : new Interval(lo, hi);
    }

    public static Interval operator +(Interval i, double n) { return new Interval(i.m_t0 + n, i.m_t1 + n); }
    public static Interval operator -(Interval i, double n) { return new Interval(i.m_t0 - n, i.m_t1 - n); }
    public static Interval operator *(Interval i, double n) { return new Interval(i.m_t0 * n, i.m_t1 * n); }
    public static bool operator ==(Interval a, Interval b) { return a.m_t0 == b.m_t0 && a.m_t1 == b.m_t1; }
    public static bool operator !=(Interval a, Interval b) { return !(a == b); }
    public int CompareTo(Interval other)
    {
      if (m_t0 < other.m_t0) return -1; if (m_t0 > other.m_t0) return 1;
      if (m_t1 < other.m_t1) return -1; if (m_t1 > other.m_t1) return 1;
      return 0;
    }
    public bool EpsilonEquals(Interval other, double epsilon) { return RhinoMath.EpsilonEquals(m_t0, other.m_t0, epsilon) && RhinoMath.EpsilonEquals(m_t1, other.m_t1, epsilon); }
    public bool Equals(Interval other) { return this == other; }
    public override bool Equals(object obj) { return obj is Interval i && this == i; }
    public override int GetHashCode() { return m_t0.GetHashCode() ^ (m_t1.GetHashCode() * 397); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", m_t0, m_t1); }
  }
}
