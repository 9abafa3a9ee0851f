// Stand-in for the layers of a model file held in memory.
using System.Collections.Generic;

namespace Rhino.FileIO
{
  public class File3dmLayerTable : IEnumerable<DocObjects.Layer>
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
    /// <summary>Adds a layer read from a model file or copied from a document, at the next index.</summary>
    internal void Add(DocObjects.Layer layer) { layer.Index = m_layers.Count; m_layers.Add(layer); }
    public DocObjects.Layer FindIndex(int index) { return index >= 0 && index < m_layers.Count ? m_layers[index] : null; }
    public DocObjects.Layer FindId(System.Guid id) { return m_layers.Find(l => l.Id == id); }
    public IEnumerator<DocObjects.Layer> GetEnumerator() { return m_layers.GetEnumerator(); }
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
