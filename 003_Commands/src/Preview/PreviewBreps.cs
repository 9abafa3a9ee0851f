/*
 * Holds one or more Breps with the display material, wire color and wire density to preview them
 * with; both constructors fill the same read-only properties, and the single-Brep one wraps its
 * Brep in a one-item list.
 */
using System.Collections.Generic;
using System.Drawing;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Preview
{
  class PreviewBreps
  {
    public PreviewBreps(Brep brep, DisplayMaterial material, Color wireColor, int wireDensity = 1)
    {
      Breps = new List<Brep> { brep };
      Material = material;
      WireColor = wireColor;
      WireDensity = wireDensity;
    }

    public PreviewBreps(IList<Brep> breps, DisplayMaterial material, Color wireColor, int wireDensity = 1)
    {
      Breps = breps;
      Material = material;
      WireColor = wireColor;
      WireDensity = wireDensity;
    }

    public IList<Brep> Breps { get; }
    public DisplayMaterial Material { get; }
    public Color WireColor { get; }
    public int WireDensity { get; }
  }
}
