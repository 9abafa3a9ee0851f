using System;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The feature folders of part 003 (array along a curve, surface fillets, file audit, layouts, Make2D, match): their commands run from the host's registry.</summary>
  [Collection("Host commands")]
  public class CommandsFeatureFoldersTests
  {
    [Fact]
    public void ArrayCrvPlacesTheTypedCountOfCopiesAlongTheCurve()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), new Interval(0, 1)).ToBrep());
        var path = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(40, 0, 0));
        s.Run("-ArrayCrv " + box + " \"\" \"\" " + path + " Count=5 \"\"");
        var copies = s.Doc.Objects.Where(o => o.Id != box && o.Id != path).ToList();
        Assert.Equal(5, copies.Count);
        var xs = copies.Select(o => Math.Round(o.Geometry.GetBoundingBox(true).Center.X, 6)).OrderBy(x => x).ToArray();
        Assert.Equal(0.0, xs.First(), 3);
        Assert.Equal(40.0, xs.Last(), 3);
      }
    }

    [Fact]
    public void ArrayCrvDialogViewModelSetsTheCountThatOkCommits()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), new Interval(0, 1)).ToBrep());
        var path = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(0, 30, 0));
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var vm = (global::Commands.Commands.ArrayCurveAdvanced.ArrayCurveAdvancedViewModel)dialog.GetType().GetField("ViewModel").GetValue(dialog);
          vm.ObjectCount = 3;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("ArrayCrv " + box + " \"\" \"\" " + path); }
        finally { HeadlessPlatform.Showing -= answer; }
        var ys = s.Doc.Objects.Where(o => o.Id != box && o.Id != path).Select(o => Math.Round(o.Geometry.GetBoundingBox(true).Center.Y, 3)).OrderBy(y => y).ToArray();
        Assert.Equal(new[] { 0.0, 15.0, 30.0 }, ys);
      }
    }

    [Fact]
    public void NewEtoMeshDialogOpensTheMeshPageOfTheLastPickedStyle()
    {
      using (var s = new CommandsTests.Session())
      {
        Rhino.UI.Internal.MeshingUI.MeshSettingsPage shown = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          shown = dialog.Content as Rhino.UI.Internal.MeshingUI.MeshSettingsPage;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("TestNewEtoMeshStylesDialog Analysis STL \"\""); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.NotNull(shown);
        // STL keeps the parameters the Analysis pick left.
        Assert.Equal(Rhino.UI.Internal.MeshingUI.PageStyle.STL, shown.ViewModel.PageStyle);
        Assert.Equal(s.Doc.GetAnalysisMeshingParameters(), shown.ViewModel.MeshingParameters);
      }
    }
  }
}
