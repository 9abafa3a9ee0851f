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
    static LengthUnit s_millimeters = FromKnownUnitSystem(UnitSystem.Millimeters);
    /// <summary>Returned by reference, so that it can be handed to the by-reference functions below.</summary>
    public static ref LengthUnit Millimeters => ref s_millimeters;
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
    /// <summary>The name shown to the user: the custom unit's name, or the unit system's (plural) name.</summary>
    public string DisplayName => m_name ?? m_system.ToString();
    public UnitSystem ToUnitSystem(out double metersPerUnit) { metersPerUnit = m_meters; return m_system; }
    /// <summary>The unit of the set nearest in size to this one (null when the set is empty or this unit has no size).</summary>
    public UnitSystem? ToUnitSystem(out double metersPerUnit, System.Collections.Generic.IEnumerable<UnitSystem> unitSystems)
    {
      metersPerUnit = m_meters;
      UnitSystem? nearest = null; double best = double.MaxValue;
      if (!(m_meters > 0) || unitSystems == null) return null;
      foreach (var system in unitSystems)
      {
        var meters = RhinoMath.MetersPerUnit(system);
        if (!(meters > 0)) continue;
        var distance = Math.Abs(Math.Log(meters / m_meters));
        if (distance < best) { best = distance; nearest = system; }
      }
      if (nearest.HasValue) metersPerUnit = RhinoMath.MetersPerUnit(nearest.Value);
      return nearest;
    }
    public bool IsSet => m_system != UnitSystem.Unset && m_system != UnitSystem.None;
    public static bool IsNone(ref LengthUnit unit) { return unit.m_system == UnitSystem.None; }
    public static bool IsUnset(ref LengthUnit unit) { return unit.m_system == UnitSystem.Unset; }

    /// <summary>The factor that converts lengths in one unit to the other (1 when either has no size).</summary>
    /// <remarks>The units are taken by reference (read only), so callers may hand them over with <c>ref</c>.</remarks>
    public static double Scale(in LengthUnit from, in LengthUnit to)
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
