// Stand-in placeholder type for the host's picked object reference under a point (no picking here).
namespace Rhino.Input.Custom
{
  public class ObjRefPointOn : DocObjects.ObjRef
  {
    internal ObjRefPointOn(DocObjects.RhinoObject obj) : base(obj) { }
  }
}
