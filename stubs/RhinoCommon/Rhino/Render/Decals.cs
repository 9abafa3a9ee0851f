// Stand-in for the decals of an object's attributes.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Render
{
  public class Decals : IEnumerable<Decal>
  {
    readonly List<Decal> m_decals = new List<Decal>();
    internal Decals() { }
    internal Decals Duplicate() { var d = new Decals(); d.m_decals.AddRange(m_decals.Select(x => x.Duplicate())); return d; }
    public int Count => m_decals.Count;
    /// <summary>Adds the decal; null is refused (false).</summary>
    public bool Add(Decal decal) { if (decal == null) return false; m_decals.Add(decal); return true; }
    public bool Remove(Decal decal) { return m_decals.Remove(decal); }
    public void Clear() { m_decals.Clear(); }
    public IEnumerator<Decal> GetEnumerator() { return m_decals.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
