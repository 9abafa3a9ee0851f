using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands
{
  /// <summary>
  /// Preview of the faces or edges a mesh tool has found, drawn as lines while enabled. In Border
  /// mode only the outline of the face set is kept; the lines are also what Border adds to the
  /// document.
  /// </summary>
  public class HilightMesh : DisplayConduit
  {
    readonly List<Line> m_lines = new List<Line>();

    /// <summary>The lines of the preview.</summary>
    public IReadOnlyList<Line> Lines => m_lines;

    public Color Color { get; set; } = Color.Red;

    /// <summary>
    /// Lines along the edges of the given faces; in Border mode only the edges that belong to one
    /// face of the set.
    /// </summary>
    public void MakeFaceLines(Mesh mesh, IList<int> faceIndices, CommandMode mode)
    {
      m_lines.Clear();
      if (mesh == null || faceIndices == null) return;
      var faces = new HashSet<int>(faceIndices);
      var edges = mesh.TopologyEdges;
      for (int i = 0; i < edges.Count; i++)
      {
        int uses = edges.GetConnectedFaces(i).Count(faces.Contains);
        if (uses == 0) continue;
        if (mode == CommandMode.Border && uses != 1) continue;
        m_lines.Add(edges.EdgeLine(i));
      }
    }

    /// <summary>Lines along the given edges: topology edge indices when topologyEdges is set.</summary>
    public void MakeEdgeLines(Mesh mesh, IList<int> edgeIndices, bool topologyEdges)
    {
      m_lines.Clear();
      if (mesh == null || edgeIndices == null) return;
      var edges = mesh.TopologyEdges;
      foreach (var i in edgeIndices)
        if (i >= 0 && i < edges.Count)
          m_lines.Add(edges.EdgeLine(i));
    }

    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      foreach (var line in m_lines)
        e.IncludeBoundingBox(line.BoundingBox);
    }

    protected override void DrawForeground(DrawEventArgs e)
    {
      foreach (var line in m_lines)
        e.Display.DrawLine(line, Color, 2);
    }
  }
}
