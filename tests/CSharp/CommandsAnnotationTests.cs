/*
 * Drives annotation, hatch and linetype commands as scripts. Each test opens a
 * CommandsTests.Session, adds objects to its document, runs a command line through s.Run, then
 * checks the document's objects and the command history in s.Text. In the scripts, objects are
 * named by id, points as x,y,z and options as Name=Value, and a quoted empty string ends the
 * current prompt. A handler on the static HeadlessPlatform.Showing event answers commands that
 * open a dialog; a finally block removes it so it cannot answer the dialogs of later tests.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Runs the text, annotation, dimension, hatch and linetype commands of part 003 from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsAnnotationTests
  {
    [Fact]
    public void ExplodeTextSplitsAtLineBreaksKeepsBlankRowsAndDeletesTheInput()
    {
      using (var s = new CommandsTests.Session())
      {
        // Four lines with a blank third, so the explode must both skip the blank line and keep its
        // row.
        var text = TextEntity.Create("one\ntwo\n\nfour", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0);
        var id = s.Doc.Objects.AddText(text);
        // The id selects the text and the empty string ends the selection.
        s.Run("ExplodeText " + id + " \"\"");

        Assert.Null(s.Doc.Objects.FindId(id));
        var lines = s.Doc.Objects.OfType<TextObject>().Select(t => t.TextGeometry).ToArray();
        Assert.Equal(new[] { "one", "two", "four" }, lines.Select(t => t.PlainText).ToArray());
        // one row per line at text height x line spacing x 1.6; the blank third line keeps its row
        var feed = text.TextHeight * 1.6;
        // Each line drops 1.6 times the text height for every row it sits below the first. With
        // height 1, "two" lands at -1.6 and "four" at -4.8, not -3.2. Rounding to nine places
        // absorbs floating-point noise.
        Assert.Equal(new[] { 0.0, Math.Round(-feed, 9), Math.Round(-3 * feed, 9) }, lines.Select(t => Math.Round(t.Plane.Origin.Y, 9)).ToArray());
        Assert.Contains("Exploded the text annotation into 3 text annotations.", s.Text);
      }
    }

    [Fact]
    public void ExplodeTextLeavesSingleLineTextAlone()
    {
      using (var s = new CommandsTests.Session())
      {
        // Padded with spaces but without a line break, so the command leaves the object as it is:
        // it stays the only object, with the same id.
        var id = s.Doc.Objects.AddText(TextEntity.Create("  one line  ", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        s.Run("ExplodeText " + id + " \"\"");
        Assert.Equal(id, Assert.Single(s.Doc.Objects).Id);
        Assert.Contains("The text annotation has no line breaks and was not exploded.", s.Text);
      }
    }

    static string Evaluate(string formula)
    {
      // Formats against RhinoDoc.ActiveDoc, so the object ids in a field resolve only while the
      // session's document is the active one.
      Assert.True(Rhino.Runtime.TextFields.TryFormat(formula, RhinoDoc.ActiveDoc, out var value));
      return value;
    }

    [Fact]
    public void DimAreaPlacesALiveAreaFieldAsTextOrLeader()
    {
      using (var s = new CommandsTests.Session())
      {
        // A closed 4 by 3 rectangle: area 12, which the field shows as 12.000.
        var square = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 3, 0), new Point3d(0, 3, 0), new Point3d(0, 0, 0) });
        s.Run("-DimArea Type=Text " + square + " 10,5,0");
        var text = s.Doc.Objects.OfType<TextObject>().Single().TextGeometry;
        // The text keeps a field naming the square's id rather than a number, so the shown area
        // stays live.
        Assert.Equal("%<Area(\"" + square + "\")>%", text.PlainTextWithFields);
        Assert.Equal(new Point3d(10, 5, 0), text.Plane.Origin);
        Assert.Equal("12.000", Evaluate(text.PlainTextWithFields));

        // The leader takes the points 4,3,0 and 8,8,0 and the empty string ends them, giving a
        // two-point leader that ends at 8,8.
        s.Run("-DimArea Type=Leader " + square + " 4,3,0 8,8,0 \"\"");
        var leader = s.Doc.Objects.OfType<LeaderObject>().Single();
        var geometry = (Leader)leader.Geometry;
        Assert.Equal(2, geometry.Points3D.Length);
        Assert.Equal(new Point3d(8, 8, 0), geometry.Points3D[1]);
        Assert.Equal("12.000", Evaluate(geometry.PlainTextWithFields));
        Assert.Contains("Command DimArea: Success", s.Text);
      }
    }

    [Fact]
    public void DimAreaEndsWhenTheLeaderPointsAreCancelled()
    {
      using (var s = new CommandsTests.Session())
      {
        var square = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 3, 0), new Point3d(0, 3, 0), new Point3d(0, 0, 0) });
        // The input ends at the leader's next point: the picked square stays selected, so a command going
        // back to its object prompt would take it again and ask for the leader over and over.
        var run = System.Threading.Tasks.Task.Run(() => s.Run("DimArea Type=Leader " + square + " 4,3,0"));
        // Runs on another task with a 30 second limit, so a command that keeps prompting fails the
        // test instead of hanging it.
        Assert.True(run.Wait(TimeSpan.FromSeconds(30)));
        Assert.Contains("Command DimArea: Cancel", s.Text);
        Assert.Empty(s.Doc.Objects.OfType<LeaderObject>());
      }
    }

    [Fact]
    public void DimCurveLengthAndDimVolumeMeasureTheirObjects()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 3-4-5 line, length 5, and a 2 by 3 by 4 box, volume 24.
        var line = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(3, 4, 0));
        var box = s.Doc.Objects.AddBox(new Box(Plane.WorldXY, new Interval(0, 2), new Interval(0, 3), new Interval(0, 4)), null);
        s.Run("-DimCurveLength Type=Text " + line + " 1,1,0");
        s.Run("-DimVolume Type=Text " + box + " 2,2,0");
        var values = s.Doc.Objects.OfType<TextObject>().Select(t => Evaluate(t.TextGeometry.PlainTextWithFields)).ToArray();
        Assert.Equal(new[] { "5.000", "24.000" }, values);
      }
    }

    [Fact]
    public void DimVolumeRefusesAnOpenSurfaceAndLeaderNeedsTwoPoints()
    {
      using (var s = new CommandsTests.Session())
      {
        // A single flat face built from three corners is an open surface with no volume, so
        // DimVolume places no text.
        var plane = s.Doc.Objects.AddBrep(Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), 0.001));
        s.Run("-DimVolume Type=Text " + plane + " 2,2,0");
        Assert.Empty(s.Doc.Objects.OfType<TextObject>());

        // A single point and then the end of input leave the leader with too few points, so the
        // command fails.
        s.Run("-Leader 0,0,0 \"\"");
        Assert.Empty(s.Doc.Objects.OfType<LeaderObject>());
        Assert.Contains("Command Leader: Failure", s.Text);
      }
    }

    [Fact]
    public void ScriptedLeaderTakesItsPointsThenItsText()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("-Leader 0,0,0 5,5,0 10,5,0 \"\" \"see here\"");
        var leader = (Leader)s.Doc.Objects.OfType<LeaderObject>().Single().Geometry;
        Assert.Equal("see here", leader.PlainText);
        Assert.Equal(3, leader.Points3D.Length);
        Assert.Equal(new Point3d(10, 5, 0), leader.Points3D[2]);
      }
    }

    [Fact]
    public void LinearDimensionEditCommitsTheTextTypedInItsDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        // An aligned dimension from 0,0 to 10,0 with its line through 5,2.
        var dim = LinearDimension.Create(AnnotationType.Aligned, s.Doc.DimStyles.Current, Plane.WorldXY, Vector3d.XAxis, new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(5, 2, 0), 0);
        var id = s.Doc.Objects.AddLinearDimension(dim, null);
        // Answers the edit dialog: it skips any other widget, types into the AnnotationPanel's
        // text box and clicks OK. The check below expects "<>" kept as typed in PlainText.
        EventHandler<Eto.Headless.ShowingEventArgs> type = (sender, e) =>
        {
          var dialog = e.Widget as Rhino.UI.Forms.CommandDialog;
          if (dialog == null) return;
          ((Rhino.UI.Controls.AnnotationPanel)dialog.Content).TextBox.Text = "<> typical";
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += type;
        try { s.Run("LinearDimensionEdit " + id); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= type; }
        Assert.Equal("<> typical", ((LinearDimension)s.Doc.Objects.FindId(id).Geometry).PlainText);
        Assert.Contains("Command LinearDimensionEdit: Success", s.Text);
      }
    }

    [Fact]
    public void GeometricToleranceOpensItsDialogAndPlacesTheFilledFrameInTheToleranceStyle()
    {
      using (var s = new CommandsTests.Session())
      {
        string title = null;
        // Records the dialog title and fills the tolerance and datum boxes, found by their
        // tooltips, before clicking OK.
        EventHandler<Eto.Headless.ShowingEventArgs> fill = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          title = dialog.Title;
          var boxes = dialog.Children.OfType<Eto.Forms.TextBox>().ToList();
          boxes.First(b => b.ToolTip == "Tolerance value").Text = "0.5";
          boxes.First(b => b.ToolTip == "Datum reference value").Text = "A";
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += fill;
        try { s.Run("GeometricTolerance 5,5,0"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= fill; }

        Assert.Equal("Geometric Tolerance", title);
        Assert.Contains("Command GeometricTolerance: Success", s.Text);
        var text = s.Doc.Objects.OfType<TextObject>().Single();
        Assert.True(text.IsGeometricTolerance);
        // the frame in the symbol font's codes: braces box it, a bar parts the cells, the underline codes mark the values
        Assert.Equal("{0`.\\5`|A_}", text.TextGeometry.PlainText);
        Assert.Equal(new Point3d(5, 5, 0), text.TextGeometry.Plane.Origin);
        // Looked up by the id the text holds: the frame goes into a style named Geometric
        // Tolerance with the tolerance font, not into the current style.
        var style = s.Doc.DimStyles.FindId(text.TextGeometry.DimensionStyleId);
        Assert.Equal("Geometric Tolerance", style.Name);
        Assert.True(style.Font.IsGeometricToleranceFont);
      }
    }

    [Fact]
    public void ScriptedTextAddsTheTypedLinesAtThePickedPoint()
    {
      using (var s = new CommandsTests.Session())
      {
        // The backslash-n reaches the command as two characters and comes back as a line break;
        // PlainText may use \r\n, so it is normalised before comparing.
        s.Run("-Text \"first\\nsecond\" 5,5,0");
        var text = s.Doc.Objects.OfType<TextObject>().Single().TextGeometry;
        Assert.Equal("first\nsecond", text.PlainText.Replace("\r\n", "\n"));
        Assert.Equal(s.Doc.DimStyles.Current.TextHeight, text.TextHeight);
        Assert.Equal(new Point3d(5, 5, 0), text.Plane.Origin);
      }
    }

    [Fact]
    public void ScriptedTextObjectMakesClosedOutlineCurvesWithTheTextAsUserText()
    {
      using (var s = new CommandsTests.Session())
      {
        // HI placed at 100,0,0 becomes outline curves that each carry the string as user text
        // under TextObject_String.
        s.Run("-TextObject HI 100,0,0");
        var curves = s.Doc.Objects.OfType<CurveObject>().ToArray();
        Assert.NotEmpty(curves);
        Assert.All(curves, c => Assert.True(c.CurveGeometry.IsClosed));
        Assert.All(curves, c => Assert.Equal("HI", c.Attributes.GetUserString("TextObject_String")));
        var box = BoundingBox.Empty;
        foreach (var c in curves) box.Union(c.CurveGeometry.GetBoundingBox(true));
        // BoundingBox.Empty grows with each Union. The left edge may sit up to one unit before the
        // insertion point, and the box is printed on failure.
        Assert.True(box.Min.X >= 99.0, box.ToString());
        // capitals stand about the style's text height
        var height = s.Doc.DimStyles.Current.TextHeight;
        Assert.InRange(box.Max.Y - box.Min.Y, 0.8 * height, 1.3 * height);
      }
    }

    [Fact]
    public void SetHatchBaseAndRotationMovesTheBaseAndWrapsTheAngle()
    {
      using (var s = new CommandsTests.Session())
      {
        var square = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 4, 0), new Point3d(0, 4, 0), new Point3d(0, 0, 0) });
        // Hatch.Create answers an array; the first hatch is taken, with pattern index 0, rotation
        // 0 and scale 1.
        var id = s.Doc.Objects.AddHatch(Hatch.Create(square, 0, 0, 1, 0.001)[0]);
        // Point and Degree are options of the prompt that follows the selection; the final empty
        // string ends that prompt.
        s.Run("-SetHatchBaseAndRotation " + id + " \"\" Point 3,4,0 Degree -30 \"\"");
        var hatch = (Hatch)s.Doc.Objects.FindId(id).Geometry;
        Assert.Equal(new Point3d(3, 4, 0), hatch.BasePoint);
        // An angle of -30 degrees is stored wrapped into one turn: -30 + 360 = 330, compared to
        // nine decimal places.
        Assert.Equal(330.0, RhinoMath.ToDegrees(hatch.PatternRotation), 9);
      }
    }

    [Fact]
    public void EditHatchGradientReflectsOnlyTheFillStylesNamedReflected()
    {
      using (var s = new CommandsTests.Session())
      {
        var square = new PolylineCurve(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 4, 0), new Point3d(0, 4, 0), new Point3d(0, 0, 0) });
        var id = s.Doc.Objects.AddHatch(Hatch.Create(square, 0, 0, 1, 0.001)[0]);
        // The sign of Repeat marks the style: LinearReflected gives a negative value, and
        // RadialWrapped gives a positive one with a radial gradient.
        s.Run("EditHatchGradient " + id + " \"\" FillStyle=LinearReflected \"\"");
        Assert.True(((Hatch)s.Doc.Objects.FindId(id).Geometry).GetGradientFill().Repeat < 0);
        s.Run("EditHatchGradient " + id + " \"\" FillStyle=RadialWrapped \"\"");
        var fill = ((Hatch)s.Doc.Objects.FindId(id).Geometry).GetGradientFill();
        Assert.Equal(Rhino.Display.GradientType.Radial, fill.GradientType);
        Assert.True(fill.Repeat > 0);
      }
    }

    [Fact]
    public void ScriptedSetCustomLinetypeGivesTheObjectItsOwnWidthAndPattern()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        // Width 2, a two-entry pattern and square caps are set on the object itself and checked
        // through its attributes' custom linetype.
        s.Run("-SetCustomLinetype " + id + " \"\" Width=2 Pattern \"1,-0.5\" CapStyle=Square \"\"");
        var custom = s.Doc.Objects.FindId(id).Attributes.GetCustomLinetype();
        Assert.NotNull(custom);
        Assert.Equal(2.0, custom.Width);
        Assert.Equal(LineCapStyle.Square, custom.LineCapStyle);
        Assert.Equal(2, custom.SegmentCount);
        Assert.Contains("Command SetCustomLinetype: Success", s.Text);
      }
    }

    [Fact]
    public void ScriptedLinetypesShowsHidesAndTogglesThePanel()
    {
      using (var s = new CommandsTests.Session())
      {
        // Yes shows the panel; Toggle then hides it, because it was visible.
        var id = Rhino.UI.DialogPanels.LinetypesCommandPanel.PanelId;
        s.Run("-Linetypes TabVisible=Yes");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("-Linetypes TabVisible=Toggle");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
      }
    }
  }
}
