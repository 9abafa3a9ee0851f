// Stand-in for the older host API's poly edge: a poly curve of edge or curve segments.
using RMA.OpenNURBS;

namespace RMA.Rhino
{
  public class MRhinoPolyEdge : OnPolyCurve
  {
  }
}
