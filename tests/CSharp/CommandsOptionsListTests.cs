/*
 * Runs two test commands of the options list through the host's command registry. One flips the
 * model-distance flag of each linetype. The other shows a grid dialog whose rows are found by
 * their labels on the headless platform, and whose typed text must still be there on a second run.
 */
using System;
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;
using Xunit;

namespace Tests
{
  /// <summary>The 003 test commands built on the options list, run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsOptionsListTests
  {
    [Fact]
    public void SetAllLinetypeScaleTogglesTheUnitsOfEveryLinetype()
    {
      using (var s = new CommandsTests.Session())
      {
        // Only Dotted is set to model distances first, so the toggle is seen going both ways.
        int dashed = s.Doc.Linetypes.Add("Dashed", new[] { 1.0, -0.5 });
        int dotted = s.Doc.Linetypes.Add("Dotted", new[] { 0.0, -0.5 });
        var lt = s.Doc.Linetypes.FindIndex(dotted);
        lt.AlwaysModelDistances = true;
        // Modify stores the edited linetype back at its index in the table.
        s.Doc.Linetypes.Modify(lt, dotted, true);

        s.Run("-TestSetAllLinetypeScale Toggle");

        Assert.True(s.Doc.Linetypes.FindIndex(dashed).AlwaysModelDistances);
        Assert.False(s.Doc.Linetypes.FindIndex(dotted).AlwaysModelDistances);
      }
    }

    /// <summary>The last control of type T in the row with the given label.</summary>
    static T InRow<T>(Container dialog, string label) where T : Control
    {
      // Finds the first label with the text and takes the last T among that label's siblings,
      // which is the control of the row's container.
      return dialog.Children.OfType<Label>().First(l => l.Text == label).Parent.Children.OfType<T>().Last();
    }

    [Fact]
    public void OptionsGridListBindsItsRowsAndKeepsTheValuesBetweenRuns()
    {
      using (var s = new CommandsTests.Session())
      {
        string echoed = null, shownAgain = null;
        int runs = 0;
        EventHandler<Eto.Headless.ShowingEventArgs> handler = (o, e) =>
        {
          if (!(e.Widget is Dialog<Rhino.Commands.Result> dialog)) return;
          // The first showing types into the row and reads its echo label; the second reads the
          // text the dialog opens with.
          if (runs++ == 0)
          {
            InRow<TextBox>(dialog, "AAA").Text = "typed";
            echoed = InRow<Label>(dialog, "AAA->").Text;
          }
          else
            shownAgain = InRow<TextBox>(dialog, "AAA").Text;
        };
        // The handler is removed in the finally block so later dialogs in the session are not
        // touched.
        Eto.Headless.HeadlessPlatform.Showing += handler;
        try
        {
          s.Run("TestOptionsGridList");
          s.Run("TestOptionsGridList");
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= handler; }
        Assert.Equal("typed", echoed);
        Assert.Equal("typed", shownAgain);
      }
    }
  }
}
