/*
 * Builds two unit quads side by side in the document, runs the scripted ExtractMeshEdges on them
 * and counts the curves it adds. Naked mode is checked against the six boundary edges of the 2 by
 * 1 outline. Unwelded mode is checked on a mesh whose faces share vertex indices and on one where
 * they do not.
 */
using System;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>ExtractMeshEdges of part 003, run from the host on typed input.</summary>
  [Collection("Host commands")]
  public class CommandsMeshEdgeTests
  {
    /// <summary>Two unit quads side by side. With <paramref name="welded"/> false the right quad has
    /// its own copies of the two shared corners.</summary>
    static Guid AddPair(CommandsTests.Session s, bool welded)
    {
      // Vertices 6 and 7 repeat the points of 1 and 2, so the unwelded right face meets the left
      // one along x = 1 without sharing any index.
      var mesh = new Mesh();
      foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0),
                                new Point3d(2, 0, 0), new Point3d(2, 1, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0) })
        mesh.Vertices.Add(p);
      mesh.Faces.AddFace(0, 1, 2, 3);
      if (welded) mesh.Faces.AddFace(1, 4, 5, 2); else mesh.Faces.AddFace(6, 4, 5, 7);
      return s.Doc.Objects.AddMesh(mesh);
    }

    [Fact]
    public void ExtractMeshEdgesAddsALineForEachNakedEdge()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddPair(s, true);
        // The empty quoted input ends the option prompt with Enter.
        s.Run("-ExtractMeshEdges " + id + " ExtractBy=Naked JoinResults=No \"\"");
        var lines = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToList();
        // The outline of the 2 by 1 rectangle is six unit edges: 2 + 1 + 2 + 1 = 6 in length.
        Assert.Equal(6, lines.Count);
        Assert.Equal(6.0, lines.Sum(c => c.GetLength()), 9);
      }
    }

    [Fact]
    public void UnweldedAddsTheNakedEdgesAndTheEdgeWhereTheFacesHaveTheirOwnVertices()
    {
      using (var s = new CommandsTests.Session())
      {
        var welded = AddPair(s, true);
        s.Run("-ExtractMeshEdges " + welded + " ExtractBy=Unwelded JoinResults=No \"\"");
        // With shared indices the unwelded mode adds only the six naked edges.
        Assert.Equal(6, s.Doc.Objects.OfType<CurveObject>().Count());

        // The first run's curves are deleted so the next count holds only the second run's output.
        foreach (var o in s.Doc.Objects.OfType<CurveObject>().ToList()) s.Doc.Objects.Delete(o, true);
        var id = AddPair(s, false);
        s.Run("-ExtractMeshEdges " + id + " ExtractBy=Unwelded JoinResults=No \"\"");
        var lines = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToList();
        Assert.Equal(7, lines.Count);
        // The seventh line is the seam at x = 1, where each face has its own copies of the
        // corners.
        Assert.Single(lines, c => c.PointAtStart.X == 1 && c.PointAtEnd.X == 1);
      }
    }
  }
}
