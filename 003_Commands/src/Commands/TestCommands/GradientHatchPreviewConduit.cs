using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands.TestCommands
{
  /// <summary>
  /// Shows the hatches of the gradient hatch test filled with the gradient being edited: the start
  /// colour at the start point, the end colour at the end point and the mid stops between, linear
  /// along the line or radial round the start point.
  /// </summary>
  public class GradientHatchPreviewConduit : DisplayConduit
  {
    List<ColorStop> m_mid_stops = new List<ColorStop>();
    List<Hatch> m_hatches = new List<Hatch>();

    public Color StartColor { get; set; }
    public Color EndColor { get; set; }
    public bool Linear { get; set; } = true;
    public Point3d StartPoint { get; set; }
    public Point3d EndPoint { get; set; }
    public double Repeat { get; set; }

    /// <summary>The stops between the start and end colours, by position along the gradient.</summary>
    public void SetMidStops(IEnumerable<ColorStop> stops)
    {
      m_mid_stops = stops?.ToList() ?? new List<ColorStop>();
    }

    /// <summary>The hatches drawn with the gradient; null draws none.</summary>
    public void SetHatches(IEnumerable<Hatch> hatches)
    {
      m_hatches = hatches?.ToList() ?? new List<Hatch>();
    }

    /// <summary>The gradient as set now: the start colour at 0, the mid stops, the end colour at 1.</summary>
    public ColorGradient GetColorGradient()
    {
      var gradient = new ColorGradient
      {
        GradientType = Linear ? GradientType.Linear : GradientType.Radial,
        StartPoint = StartPoint,
        EndPoint = EndPoint,
        Repeat = Repeat
      };
      var stops = new List<ColorStop> { new ColorStop(StartColor, 0.0) };
      stops.AddRange(m_mid_stops);
      stops.Add(new ColorStop(EndColor, 1.0));
      gradient.SetColorStops(stops);
      return gradient;
    }

    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      foreach (var hatch in m_hatches)
        e.IncludeBoundingBox(hatch.GetBoundingBox(false));
    }

    protected override void PostDrawObjects(DrawEventArgs e)
    {
      var gradient = GetColorGradient();
      foreach (var hatch in m_hatches)
        e.Display.DrawGradientHatch(hatch, gradient, 1.0);
    }
  }
}
