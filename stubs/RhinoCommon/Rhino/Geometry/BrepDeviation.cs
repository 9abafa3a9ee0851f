// Stand-in for the host's result of a brep-to-brep deviation measurement.
namespace Rhino.Geometry
{
  public class BrepDeviation
  {
    internal BrepDeviation(BrepDeviationMeasure aToB, BrepDeviationMeasure bToA)
    {
      AToB = aToB;
      BToA = bToA;
    }

    public BrepDeviationMeasure AToB { get; }
    /// <summary>Null when only one direction was measured.</summary>
    public BrepDeviationMeasure BToA { get; }

    /// <summary>The larger maximum of the measured directions.</summary>
    public BrepDeviationSample Maximum
    {
      get
      {
        var a = AToB?.Maximum;
        var b = BToA?.Maximum;
        if (a == null) return b;
        if (b == null) return a;
        return b.Deviation > a.Deviation ? b : a;
      }
    }
  }
}
