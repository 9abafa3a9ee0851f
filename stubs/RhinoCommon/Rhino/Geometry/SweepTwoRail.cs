// Stand-in for the host's two-rail sweep: free-form breps are not modelled here, so every sweep is a plain failure (no breps).
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public class SweepTwoRail
  {
    public bool ClosedSweep { get; set; }
    public double SweepTolerance { get; set; }
    public double AngleToleranceRadians { get; set; }
    public bool MaintainHeight { get; set; }

    public Brep[] PerformSweep(Curve rail1, Curve rail2, IEnumerable<Curve> crossSections) { return new Brep[0]; }
    public Brep[] PerformSweepRefit(Curve rail1, Curve rail2, IEnumerable<Curve> crossSections, double refitTolerance) { return new Brep[0]; }
    public Brep[] PerformSweepRebuild(Curve rail1, Curve rail2, IEnumerable<Curve> crossSections, int rebuildCount) { return new Brep[0]; }
  }
}
