// Stand-in for the host's object group.
using System;

namespace Rhino.DocObjects
{
  [Serializable]
  public class Group : ModelComponent
  {
    public Group() { }
    public override ModelComponentType ComponentType => ModelComponentType.Group;
  }
}
