// Stand-in for the host's polygon mesh (continued): its naked edges joined into polylines.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>The edges used by one face only, joined end to end into polylines; null when there are none.</summary>
    public Polyline[] GetNakedEdges()
    {
      var edges = TopologyEdges;
      var naked = new List<(int a, int b)>();
      for (int i = 0; i < edges.Count; i++)
        if (edges.GetConnectedFaces(i).Length == 1)
        {
          var pair = edges.GetTopologyVertices(i);
          naked.Add((pair.I, pair.J));
        }
      if (naked.Count == 0) return null;
      var used = new bool[naked.Count];
      var result = new List<Polyline>();
      for (int first = 0; first < naked.Count; first++)
      {
        if (used[first]) continue;
        used[first] = true;
        var chain = new List<int> { naked[first].a, naked[first].b };
        for (bool grown = true; grown;)
        {
          grown = false;
          for (int i = 0; i < naked.Count; i++)
          {
            if (used[i]) continue;
            var (a, b) = naked[i];
            int end = chain[chain.Count - 1], start = chain[0];
            if (a == end) chain.Add(b);
            else if (b == end) chain.Add(a);
            else if (b == start) chain.Insert(0, a);
            else if (a == start) chain.Insert(0, b);
            else continue;
            used[i] = grown = true;
          }
        }
        var pl = new Polyline();
        foreach (int v in chain) pl.Add(TopologyVertices[v]);
        result.Add(pl);
      }
      return result.ToArray();
    }
  }
}
