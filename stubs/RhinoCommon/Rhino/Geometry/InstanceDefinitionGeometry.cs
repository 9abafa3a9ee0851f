// Stand-in for the host's block definition base (the document's block definitions derive from it).
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public class InstanceDefinitionGeometry : DocObjects.ModelComponent
  {
    public InstanceDefinitionGeometry() { }
    public override DocObjects.ModelComponentType ComponentType => DocObjects.ModelComponentType.InstanceDefinition;
  }
}
