// Stand-in for the host's object plot weight sources.
namespace Rhino.DocObjects
{
  public enum ObjectPlotWeightSource
  {
    PlotWeightFromLayer = 0,
    PlotWeightFromObject = 1,
    PlotWeightFromParent = 3,
    /// <summary>Later names of the same sources.</summary>
    ByLayer = PlotWeightFromLayer,
    ByObject = PlotWeightFromObject,
    ByParent = PlotWeightFromParent
  }
}
