// Stand-in for the layers of a model file held in memory.
using System.Collections.Generic;

namespace Rhino.FileIO
{
  public class File3dmLayerTable
  {
    readonly List<DocObjects.Layer> m_layers = new List<DocObjects.Layer>();
    internal File3dmLayerTable() { }
    public int Count => m_layers.Count;
    /// <summary>Adds a layer with the name and colour; its index.</summary>
    public int AddLayer(string name, System.Drawing.Color color)
    {
      m_layers.Add(new DocObjects.Layer { Name = name, Color = color });
      return m_layers.Count - 1;
    }
  }
}
