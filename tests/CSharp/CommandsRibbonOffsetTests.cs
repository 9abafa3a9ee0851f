/*
 * Opens the ribbon offset dialog modally on the headless Eto platform and drives it from a Showing
 * handler while ShowModal blocks. The handler checks the first offset, changes the distance,
 * switches to rebuilding and closes the dialog; the flags it sets and the disabled preview are
 * asserted after ShowModal returns.
 */
using System;
using System.Linq;
using Eto.Forms;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The ribbon offset dialog of part 003 on the headless Eto platform, bound to its view model.</summary>
  [Collection("Host commands")]
  public class CommandsRibbonOffsetTests
  {
    [Fact]
    public void ShownOffsetsTowardThePickedSideAndClosingClearsThePreview()
    {
      using (var s = new CommandsTests.Session())
      {
        var asm = typeof(Commands.Commands.PointCommand).Assembly;
        var input = new LineCurve(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        // Built by type name with a line from x = 0 to 10 and a pick at y = -3, so the offset lies
        // on the negative y side.
        var dialog = (Rhino.UI.Forms.CommandDialog)Activator.CreateInstance(asm.GetType("Commands.UI.RibbonOffsetCommandDialog"),
          s.Doc, input, new Point3d(5, -3, 0), Vector3d.ZAxis);
        var vm = (Commands.UI.RibbonOffsetViewModel)dialog.DataContext;
        bool previewed = false, rebuilt = false;
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (e.Widget != dialog) return;
          // Shown built the first offset: one unit toward the picked side, with a swept ribbon.
          Assert.Equal(-1, vm.OffsetCurve.PointAtStart.Y, 6);
          Assert.NotEmpty(vm.Ribbons);
          previewed = vm.DrawOffsetPreviewConduit.Enabled;
          // The offset follows the distance at once: its end moves to y = -2.
          vm.OffsetDistance = 2;
          Assert.Equal(-2, vm.OffsetCurve.PointAtEnd.Y, 6);
          dialog.Children.OfType<RadioButton>().First(r => r.Text.StartsWith("Rebuild")).Checked = true;
          rebuilt = vm.RebuildCurve && vm.OffsetCurve is NurbsCurve nc && nc.Points.Count == 5;
          dialog.Close();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        // Unhooked in finally so that dialogs shown by later tests do not reach this handler.
        try { dialog.ShowModal(); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.True(previewed);
        Assert.True(rebuilt);
        Assert.False(vm.DrawOffsetPreviewConduit.Enabled);
      }
    }
  }
}
