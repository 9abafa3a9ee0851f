// Stand-in for the host's rigid transform kinds.
namespace Rhino.Geometry
{
  public enum TransformRigidType
  {
    NotRigid = 0,
    Rigid = 1,
    RigidReversing = -1,
    MirrorTransform = -1
  }
}
