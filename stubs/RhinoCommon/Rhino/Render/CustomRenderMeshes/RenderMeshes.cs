// Stand-in for the host's list of custom render mesh instances handed to the renderer.
using System.Collections.Generic;

namespace Rhino.Render.CustomRenderMeshes
{
  public class RenderMeshes
  {
    private readonly List<Instance> m_instances = new List<Instance>();

    public uint Hash { get; set; }
    public IEnumerable<Instance> Instances => m_instances;
    public int InstanceCount => m_instances.Count;

    public void AddInstance(Instance instance)
    {
      if (instance != null) m_instances.Add(instance);
    }
  }
}
