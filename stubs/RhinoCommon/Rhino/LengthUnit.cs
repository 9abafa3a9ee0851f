// Stand-in for the host's length unit: a known unit system, or a named custom unit with its size in meters.
using System;

namespace Rhino
{
  [Serializable]
  public struct LengthUnit : IEquatable<LengthUnit>
  {
    readonly UnitSystem m_system;
    readonly double m_meters;
    readonly string m_name;

    LengthUnit(UnitSystem system, double metersPerUnit, string name) { m_system = system; m_meters = metersPerUnit; m_name = name; }

    public static LengthUnit None => new LengthUnit(UnitSystem.None, 0, null);
    public static LengthUnit Unset => new LengthUnit(UnitSystem.Unset, RhinoMath.UnsetValue, null);
    public static LengthUnit Millimeters => FromKnownUnitSystem(UnitSystem.Millimeters);
    public static LengthUnit Meters => FromKnownUnitSystem(UnitSystem.Meters);
    public static LengthUnit Inches => FromKnownUnitSystem(UnitSystem.Inches);
    public static LengthUnit Feet => FromKnownUnitSystem(UnitSystem.Feet);

    public static LengthUnit FromKnownUnitSystem(UnitSystem system) { return new LengthUnit(system, RhinoMath.MetersPerUnit(system), null); }
    /// <summary>A custom unit: its name and its length expressed in the given unit system.</summary>
    public static LengthUnit FromCustomUnitSystem(string name, double unitsPerCustomUnit, UnitSystem units)
    {
      return new LengthUnit(UnitSystem.CustomUnits, unitsPerCustomUnit * RhinoMath.MetersPerUnit(units), name);
    }

    public UnitSystem UnitSystem => m_system;
    public double MetersPerUnit => m_meters;
    public string Name => m_name ?? m_system.ToString();
    public UnitSystem ToUnitSystem(out double metersPerUnit) { metersPerUnit = m_meters; return m_system; }
    public bool IsSet => m_system != UnitSystem.Unset && m_system != UnitSystem.None;

    /// <summary>The factor that converts lengths in one unit to the other (1 when either has no size).</summary>
    public static double Scale(LengthUnit from, LengthUnit to)
    {
      if (!(from.m_meters > 0) || !(to.m_meters > 0)) return 1.0;
      return from.m_meters / to.m_meters;
    }

    public bool Equals(LengthUnit other) { return m_system == other.m_system && m_meters == other.m_meters && m_name == other.m_name; }
    public override bool Equals(object obj) { return obj is LengthUnit u && Equals(u); }
    public override int GetHashCode() { return m_system.GetHashCode() ^ m_meters.GetHashCode(); }
    public static bool operator ==(LengthUnit a, LengthUnit b) { return a.Equals(b); }
    public static bool operator !=(LengthUnit a, LengthUnit b) { return !a.Equals(b); }
    public override string ToString() { return Name; }
  }
}
