/*
 * Declares the serial collection that all host command tests join, the Session that each of them
 * uses, and tests of the core commands. A Session sends the console's output to a StringWriter and
 * its input to an empty reader. As a result, a command that asks for more than its line gives
 * reads end of input, and the captured text can be searched for its result line. The command
 * registry is built once per process and reused, while every Session gets a new document made the
 * active one. Dispose restores only the console.
 */
using System;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The host command tests share the console and the active document: they run alone.</summary>
  [CollectionDefinition("Host commands", DisableParallelization = true)]
  public class HostCommandsCollection { }

  /// <summary>Runs the host commands of part 003 from the host's command registry on a fresh document.</summary>
  [Collection("Host commands")]
  public class CommandsTests
  {
    /// <summary>The registry with the commands plug-in loaded, and what the run printed.</summary>
    internal sealed class Session : IDisposable
    {
      /// <summary>
      /// Built by the first Session and kept for every later one. Its loading messages go to that
      /// first session's Output.
      /// </summary>
      static Host.CommandRegistry s_registry;
      /// <summary>
      /// The console's streams are saved so Dispose can put them back.
      /// </summary>
      readonly TextWriter m_saved_out;
      readonly TextReader m_saved_in;
      public readonly StringWriter Output = new StringWriter();
      public readonly RhinoDoc Doc;

      public Session()
      {
        m_saved_out = Console.Out;
        m_saved_in = Console.In;
        Console.SetOut(Output);
        // With empty input, a prompt the line doesn't answer reads end of input.
        // EndOfInputCancelsAndAddsNothing shows that such a command cancels.
        Console.SetIn(new StringReader(string.Empty));
        EtoPlatform.Start();
        if (s_registry == null)
        {
          s_registry = new Host.CommandRegistry();
          // Both the commands' assembly and the host's own assembly are loaded, so commands from
          // either can be run.
          s_registry.LoadAssembly(typeof(global::Commands.Commands.PointCommand).Assembly, Output);
          s_registry.LoadAssembly(typeof(Host.CommandRegistry).Assembly, Output);
        }
        // Another test's host may have taken the script runner since: the macros of this session's commands run in its host.
        Rhino.RhinoApp.ScriptRunner = (Func<string, bool>)Delegate.CreateDelegate(typeof(Func<string, bool>), s_registry, "RunScript");
        // A new document is made active, so commands that work on the active document see only
        // this test's objects.
        Doc = new RhinoDoc();
        RhinoDoc.ActiveDoc = Doc;
      }

      public Host.CommandRegistry Registry => s_registry;
      /// <summary>
      /// The whole line goes in at once: the command name, its options, picks and "" for Enter, in
      /// prompt order.
      /// </summary>
      public void Run(string line) { s_registry.RunLine(line); }
      public string Text => Output.ToString();

      /// <summary>
      /// Only the console is restored. The registry, the script runner and the active document are
      /// left as they are.
      /// </summary>
      public void Dispose()
      {
        Console.SetOut(m_saved_out);
        Console.SetIn(m_saved_in);
      }
    }

    [Fact]
    public void PointAddsAPointObjectAtTheTypedLocation()
    {
      using (var s = new Session())
      {
        s.Run("Point 1,2,3");
        var point = Assert.IsType<PointObject>(Assert.Single(s.Doc.Objects));
        Assert.Equal(new Point3d(1, 2, 3), point.PointGeometry.Location);
        Assert.Contains("Command Point: Success", s.Text);
      }
    }

    [Fact]
    public void PointsAddsEachPointUntilEnterAndUndoDropsTheLast()
    {
      using (var s = new Session())
      {
        // Undo removes 1,0,0 and the "" ends input, which leaves the X values 0, 2 and 3.
        s.Run("Points 0,0,0 1,0,0 Undo 2,0,0 3,0,0 \"\"");
        var xs = s.Doc.Objects.OfType<PointObject>().Select(p => p.PointGeometry.Location.X).ToArray();
        Assert.Equal(new[] { 0.0, 2.0, 3.0 }, xs);
      }
    }

    [Fact]
    public void PolygonBuildsAClosedPolylineWithTheTypedSideCount()
    {
      using (var s = new Session())
      {
        // The centre is 0,0,0 and the corner is at 10,0,0, so the radius is 10. A hexagon's side
        // equals its radius, so the perimeter is 60. The closed polyline repeats its first point,
        // which gives 7 points.
        s.Run("Polygon NumSides=6 0,0,0 10,0,0");
        var curve = Assert.IsType<CurveObject>(Assert.Single(s.Doc.Objects)).CurveGeometry;
        Assert.True(curve.TryGetPolyline(out Polyline polyline));
        Assert.Equal(7, polyline.Count);
        Assert.True(polyline.IsClosed);
        Assert.Equal(60.0, polyline.Length, 6);
      }
    }

    [Fact]
    public void ScriptedDotTakesTextThenLocation()
    {
      using (var s = new Session())
      {
        s.Run("-Dot Height 20 \"two words\" 5,5,0");
        var dot = Assert.IsType<TextDotObject>(Assert.Single(s.Doc.Objects)).TextDotGeometry;
        Assert.Equal("two words", dot.Text);
        Assert.Equal(20, dot.FontHeight);
        Assert.Equal(new Point3d(5, 5, 0), dot.Point);
      }
    }

    [Fact]
    public void PointGridAndMeshPlaneBuildFromTheTypedCounts()
    {
      using (var s = new Session())
      {
        // 3 × 2 × 1 gives 6 points, and the last one is the far corner (4, 2, 0).
        s.Run("PointGrid XNumber=3 YNumber=2 ZNumber=1 0,0,0 4,2,0 \"\"");
        var cloud = Assert.IsType<PointCloudObject>(Assert.Single(s.Doc.Objects)).PointCloudGeometry;
        Assert.Equal(6, cloud.Count);
        Assert.Equal(new Point3d(4, 2, 0), cloud.GetPoints().Last());

        // 4 × 2 gives 8 faces, and (4 + 1) × (2 + 1) gives 15 vertices.
        s.Run("MeshPlane XNumber=4 YNumber=2 0,0,0 8,4,0");
        var mesh = s.Doc.Objects.OfType<MeshObject>().Single().MeshGeometry;
        Assert.Equal(8, mesh.Faces.Count);
        Assert.Equal(15, mesh.Vertices.Count);
      }
    }

    [Fact]
    public void SelKeyAndSelValueSelectByUserText()
    {
      using (var s = new Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        var c = s.Doc.Objects.AddPoint(new Point3d(2, 0, 0));
        // a has Width=10, b has Height=10, and c holds a field that evaluates to its own name,
        // which is set to "ten" below.
        foreach (var (id, key, value) in new[] { (a, "Width", "10"), (b, "Height", "10"), (c, "Height", "%<ObjectName()>%") })
        {
          var obj = s.Doc.Objects.FindId(id);
          obj.Attributes.SetUserString(key, value);
          if (id == c) obj.Attributes.Name = "ten";
          obj.CommitChanges();
        }

        // The wildcard wid* matches the key Width regardless of case, so only a is selected.
        s.Run("SelKey wid*");
        Assert.Equal(new[] { a }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());

        s.Doc.Objects.UnselectAll();
        // "TEN" matches c's evaluated field "ten" regardless of case, but not b's literal "10".
        s.Run("SelValue TEN");
        Assert.Equal(new[] { c }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());
      }
    }

    [Fact]
    public void IsolateHidesTheOthersAndUnisolateShowsOnlyThoseAgain()
    {
      using (var s = new Session())
      {
        var keep = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var other = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        var hiddenBefore = s.Doc.Objects.AddPoint(new Point3d(2, 0, 0));
        // This point is hidden before the isolate.
        s.Doc.Objects.Hide(hiddenBefore, true);

        // The id picks the object to keep, and "" ends the selection.
        s.Run("Isolate " + keep + " \"\"");
        Assert.True(s.Doc.Objects.FindId(other).IsHidden);
        Assert.False(s.Doc.Objects.FindId(keep).IsHidden);

        s.Run("Unisolate");
        Assert.False(s.Doc.Objects.FindId(other).IsHidden);
        // Unisolate shows only what Isolate hid, so the point hidden earlier stays hidden.
        Assert.True(s.Doc.Objects.FindId(hiddenBefore).IsHidden);
      }
    }

    [Fact]
    public void LicenceTouchPointsAreRefused()
    {
      using (var s = new Session())
      {
        s.Run("Login");
        s.Run("Logout");
        s.Run("ValidateLicense");
        // Login and Logout both fail, and ValidateLicense prints that it refused.
        Assert.Contains("Command Login: Failure", s.Text);
        Assert.Contains("Command Logout: Failure", s.Text);
        Assert.Contains("refused to refresh the licence", s.Text);
      }
    }

    [Fact]
    public void EndOfInputCancelsAndAddsNothing()
    {
      using (var s = new Session())
      {
        // Point gets no location, and Polygon gets only its first point. Both reach end of input,
        // cancel and add nothing.
        s.Run("Point");
        s.Run("Polygon 0,0,0");
        Assert.Empty(s.Doc.Objects);
        Assert.Contains("Command Point: Cancel", s.Text);
        Assert.Contains("Command Polygon: Cancel", s.Text);
      }
    }

    [Fact]
    public void ReducePolylineDropsPointsWithinTheTolerance()
    {
      using (var s = new Session())
      {
        // The middle point is only 0.001 off the line from (0,0) to (2,0), which is within the
        // 0.01 tolerance, so 4 points become 3.
        var id = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(1, 0.001, 0), new Point3d(2, 0, 0), new Point3d(2, 5, 0) });
        s.Run("ReducePolyline " + id + " \"\" 0.01");
        var curve = s.Doc.Objects.OfType<CurveObject>().Single().CurveGeometry;
        Assert.True(curve.TryGetPolyline(out Polyline polyline));
        Assert.Equal(3, polyline.Count);
      }
    }

    [Fact]
    public void ConvertTextFieldToTextReplacesTheFieldsItCanEvaluate()
    {
      using (var s = new Session())
      {
        var point = s.Doc.Objects.AddPoint(new Point3d(1, 2, 3), new ObjectAttributes { Name = "Corner" });
        // Of the two fields, only ObjectName can be evaluated; the unknown field's text stays as
        // it is.
        var text = TextEntity.Create("At %<ObjectName(\"" + point + "\")>% and %<Unknown()>%", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0);
        var id = s.Doc.Objects.AddText(text);
        s.Run("ConvertTextFieldToText " + id + " \"\"");
        var converted = (TextEntity)s.Doc.Objects.FindId(id).Geometry;
        Assert.Equal("At Corner and %<Unknown()>%", converted.PlainText);
        Assert.Contains("1 annotation object converted.", s.Text);
        Assert.Contains("1 text field could not be evaluated.", s.Text);
      }
    }

    [Fact]
    public void TriangulateNonPlanarQuadsSplitsOnlyTheTwistedQuadAlongItsShortDiagonal()
    {
      using (var s = new Session())
      {
        var mesh = new Mesh();
        mesh.Vertices.Add(0, 0, 0); mesh.Vertices.Add(1, 0, 0); mesh.Vertices.Add(1, 1, 0); mesh.Vertices.Add(0, 1, 0);
        // The first quad is flat at z = 0. Vertex 5 at z = 0.5 twists the second quad, which uses
        // vertices 1, 4, 5 and 2.
        mesh.Vertices.Add(2, 0, 0); mesh.Vertices.Add(2, 1, 0.5);
        mesh.Faces.AddFace(0, 1, 2, 3);
        mesh.Faces.AddFace(1, 4, 5, 2);
        var id = s.Doc.Objects.AddMesh(mesh);
        s.Run("-TriangulateNonPlanarQuads " + id + " \"\"");
        var faces = ((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces.ToArray();
        // Diagonal 1–5 is √(1 + 1 + 0.25) = 1.5 long and 4–2 is √2 ≈ 1.414. Only the twisted quad
        // is split, so 2 faces become 3.
        Assert.Equal(3, faces.Length);
        Assert.True(faces[0].IsQuad);
        // Diagonal 1-5 is longer than 4-2, so the twisted quad is split along 4-2.
        Assert.Equal(new[] { 1, 4, 2 }, new[] { faces[1].A, faces[1].B, faces[1].C });
        Assert.Equal(new[] { 4, 5, 2 }, new[] { faces[2].A, faces[2].B, faces[2].C });
        Assert.Contains("1 quads triangulated.", s.Text);
      }
    }

    [Fact]
    public void LinetypeWithShapesAddsALinetypeRepeatingTheCurveWithItsWidthAsGap()
    {
      using (var s = new Session())
      {
        // The circle has radius 1, so its width is 2, which the linetype uses as its gap. The
        // typed spacing is 3.
        var id = s.Doc.Objects.AddCircle(new Circle(new Point3d(1, 0, 0), 1));
        s.Run("LinetypeWithShapes " + id + " \"\" Name Beads Spacing 3 \"\"");
        var linetype = s.Doc.Linetypes[s.Doc.Linetypes.Find("Beads")];
        Assert.True(linetype.HasShapes);
        Assert.Equal(3.0, linetype.ShapeSpacing);
        Assert.Equal(2.0, linetype.ShapeGap, 6);
      }
    }

    [Fact]
    public void LinetypeWithShapesCancelledAtTheOptionsAddsNoLinetype()
    {
      using (var s = new Session())
      {
        var id = s.Doc.Objects.AddCircle(new Circle(new Point3d(1, 0, 0), 1));
        // The "!" cancels at the options prompt, so no "Dots" linetype exists and Find returns a
        // negative index.
        s.Run("LinetypeWithShapes " + id + " \"\" Name Dots !");
        Assert.True(s.Doc.Linetypes.Find("Dots") < 0);
      }
    }

    [Fact]
    public void JoinTextPutsTheSecondTextOnANewLineOfTheFirstAndDeletesBoth()
    {
      using (var s = new Session())
      {
        var first = s.Doc.Objects.AddText(TextEntity.Create("Hello ", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        var second = s.Doc.Objects.AddText(TextEntity.Create("World", new Plane(new Point3d(0, -2, 0), Vector3d.ZAxis), s.Doc.DimStyles.Current, false, 0, 0));
        // Both texts are picked and "" ends the selection. Only the joined text remains, so both
        // originals were deleted.
        s.Run("JoinText " + first + " " + second + " \"\"");
        var joined = (TextEntity)Assert.Single(s.Doc.Objects).Geometry;
        // The first text's trailing space is kept before the newline.
        Assert.Equal("Hello \nWorld", joined.PlainText);
        Assert.Contains("Joined 2 text annotations into one.", s.Text);
      }
    }

    [Fact]
    public void DragStrengthKeepsTheTypedStrengthsForTheNextRun()
    {
      using (var s = new Session())
      {
        // The first run types the values. The second run accepts with "", and its prompt shows the
        // values that were kept.
        s.Run("-DragStrength DragStrength=25 NormalDragStrength=Yes NormalStrength=150 \"\"");
        s.Run("-DragStrength \"\"");
        // The last matching prompt line comes from the second run.
        var prompts = s.Text.Split('\n').Where(l => l.StartsWith("Choose drag strength option")).ToArray();
        // 150 is out of range (0.1 to 100): it is refused and the strength stays.
        Assert.Contains("DragStrength=25 NormalDragStrength=Yes NormalStrength=100 )", prompts.Last());
      }
    }
  }
}
