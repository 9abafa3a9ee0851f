// Stand-in for the host's index of a piece of geometry (edge, face, vertex...).
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct ComponentIndex : IEquatable<ComponentIndex>
  {
    public ComponentIndex(ComponentIndexType type, int index) { ComponentIndexType = type; Index = index; }
    public ComponentIndexType ComponentIndexType { get; }
    public int Index { get; }
    public static ComponentIndex Unset => new ComponentIndex(ComponentIndexType.InvalidType, -1);
    public bool IsUnset() { return ComponentIndexType == ComponentIndexType.InvalidType && Index == -1; }
    public static bool operator ==(ComponentIndex a, ComponentIndex b) { return a.ComponentIndexType == b.ComponentIndexType && a.Index == b.Index; }
    public static bool operator !=(ComponentIndex a, ComponentIndex b) { return !(a == b); }
    public bool Equals(ComponentIndex other) { return this == other; }
    public override bool Equals(object obj) { return obj is ComponentIndex c && this == c; }
    public override int GetHashCode() { return ((int)ComponentIndexType * 397) ^ Index; }
    public override string ToString() { return ComponentIndexType + "[" + Index + "]"; }
  }
}
