// Stand-in for the host's callback that puts custom grips back on an object.
namespace Rhino.DocObjects.Custom
{
  public delegate void TurnOnGripsEventHandler(RhinoObject rhObj);
}
