// Stand-in for the host's one deviation sample: a point of one brep and its closest point on the other.
namespace Rhino.Geometry
{
  public class BrepDeviationSample
  {
    internal BrepDeviationSample(Line line, ComponentIndex component, bool hasCounterpart)
    {
      Line = line;
      Component = component;
      HasCounterpart = hasCounterpart;
    }

    /// <summary>From the sampled point to its closest point on the other brep.</summary>
    public Line Line { get; }
    /// <summary>The face or edge of the measured brep the sample lies on.</summary>
    public ComponentIndex Component { get; }
    public bool HasCounterpart { get; }
    public double Deviation => HasCounterpart ? Line.Length : double.NaN;
  }
}
