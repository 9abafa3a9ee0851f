// Stand-in for the older host API's settings profile handle.
namespace RMA.Rhino
{
  public class MRhinoProfileContext
  {
  }
}
