// Stand-in for the host's polygon mesh (continued): its naked edges joined into polylines.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>For each vertex, whether it lies on an edge used by one face only.</summary>
    public bool[] GetNakedEdgePointStatus()
    {
      // Vertices at one place are one (the first of them); an edge is counted once for each face using it.
      var first = new Dictionary<Point3d, int>();
      var topo = new int[m_vertices.Count];
      for (int i = 0; i < topo.Length; i++)
      {
        if (!first.TryGetValue(m_vertices[i], out topo[i])) first[m_vertices[i]] = topo[i] = i;
      }
      var uses = new Dictionary<(int, int), int>();
      foreach (var face in m_faces)
      {
        var idx = face.Indices();
        for (int k = 0; k < idx.Length; k++)
        {
          int a = topo[idx[k]], b = topo[idx[(k + 1) % idx.Length]];
          var key = a < b ? (a, b) : (b, a);
          uses[key] = uses.TryGetValue(key, out int n) ? n + 1 : 1;
        }
      }
      var naked = new HashSet<int>();
      foreach (var kv in uses)
        if (kv.Value == 1) { naked.Add(kv.Key.Item1); naked.Add(kv.Key.Item2); }
      var status = new bool[m_vertices.Count];
      for (int i = 0; i < status.Length; i++) status[i] = naked.Contains(topo[i]);
      return status;
    }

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
