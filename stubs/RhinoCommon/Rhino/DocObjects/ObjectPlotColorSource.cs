// Stand-in for the host's object plot colour sources.
namespace Rhino.DocObjects
{
  public enum ObjectPlotColorSource
  {
    PlotColorFromLayer = 0,
    PlotColorFromObject = 1,
    PlotColorFromDisplay = 2,
    PlotColorFromParent = 3
  }
}
