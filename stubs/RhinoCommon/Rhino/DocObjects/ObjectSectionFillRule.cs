// Stand-in for the host's section fill rules.
namespace Rhino.DocObjects
{
  public enum ObjectSectionFillRule
  {
    ClosedCurves = 0,
    SolidObjects = 1
  }
}
