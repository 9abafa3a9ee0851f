// Stand-in for the older host API's utility plug-in base.
namespace RMA.Rhino
{
  public abstract class MRhinoUtilityPlugIn : MRhinoPlugIn
  {
  }
}
