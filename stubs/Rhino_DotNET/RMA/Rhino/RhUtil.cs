// Stand-in for the older host API's global functions.
namespace RMA.Rhino
{
  public static class RhUtil
  {
    public static MRhinoApp RhinoApp() { return MRhinoApp.Instance; }
  }
}
