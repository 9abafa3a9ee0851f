/*
 * Each test fills a fresh session's document with text objects, runs FindText and checks the
 * resulting plain text, the selection and the counts the command printed. In the scripted form,
 * options and actions are typed on one line and the empty item ends the command. In the dialog
 * form, a headless Showing handler fills and clicks the dialog. TextOf reads an object's text back
 * by id.
 */
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Runs FindText of part 003 from the host's command registry on the document's text objects.</summary>
  [Collection("Host commands")]
  public class CommandsFindTextTests
  {
    /// <summary>
    /// Casts the found object to TextObject, so an id that is not a text object in the document
    /// ends the test with an exception rather than a failed assertion.
    /// </summary>
    static string TextOf(CommandsTests.Session s, System.Guid id) { return ((TextObject)s.Doc.Objects.FindId(id)).TextGeometry.PlainText; }

    [Fact]
    public void FindTextReplacesAllMatchesInEveryTextObjectByCase()
    {
      using (var s = new CommandsTests.Session())
      {
        var style = s.Doc.DimStyles.Current;
        var first = s.Doc.Objects.AddText(TextEntity.Create("Cat cat", Plane.WorldXY, style, false, 0, 0));
        var second = s.Doc.Objects.AddText(TextEntity.Create("one\r\ncat and cat", Plane.WorldXY, style, false, 0, 0));
        // MatchCase=Yes leaves the capitalised Cat alone: one lowercase cat in the first object
        // and two in the second give the three replacements counted below.
        s.Run("-FindText MatchCase=Yes WholeWord=No Find=cat Replace=cats ReplaceAll \"\"");

        // a replacement that holds the found text is not found again
        Assert.Equal("Cat cats", TextOf(s, first));
        Assert.Equal("one\r\ncats and cats", TextOf(s, second));
        Assert.Contains("Replaced 3 occurrences.", s.Text);
      }
    }

    [Fact]
    public void TypedTextsStayApartAndFindTextFindsAndReplacesInEach()
    {
      using (var s = new CommandsTests.Session())
      {
        // Text keeps one text entity across its runs: each added text is the document's own copy.
        s.Run("-Text Hello 0,0,0");
        s.Run("-Text HelloWorld 0,5,0");
        s.Run("-Text abc 0,10,0");
        // The sequence comparison expects the objects to be enumerated in the order the three runs
        // added them.
        Assert.Equal(new[] { "Hello", "HelloWorld", "abc" }, s.Doc.Objects.OfType<TextObject>().Select(t => t.TextGeometry.PlainText));

        // Case-insensitive, so both Hello and the start of HelloWorld become Bye, and abc is
        // untouched.
        s.Run("-FindText MatchCase=No WholeWord=No Find=Hello Replace=Bye ReplaceAll \"\"");
        Assert.Equal(new[] { "Bye", "ByeWorld", "abc" }, s.Doc.Objects.OfType<TextObject>().Select(t => t.TextGeometry.PlainText));

        // Only ByeWorld holds World, so SelectAll leaves exactly one object selected.
        s.Run("-FindText Find=World SelectAll \"\"");
        Assert.Contains("Found 1 occurrences.", s.Text);
        Assert.Equal("ByeWorld", ((TextObject)Assert.Single(s.Doc.Objects.GetSelectedObjects(false, false))).TextGeometry.PlainText);
      }
    }

    [Fact]
    public void FindTextSelectAllSelectsWholeWordMatchesOnly()
    {
      using (var s = new CommandsTests.Session())
      {
        var style = s.Doc.DimStyles.Current;
        var word = s.Doc.Objects.AddText(TextEntity.Create("a DOG here", Plane.WorldXY, style, false, 0, 0));
        var part = s.Doc.Objects.AddText(TextEntity.Create("dogma", Plane.WorldXY, style, false, 0, 0));
        // With WholeWord=Yes and MatchCase=No, DOG counts as a word in the first text, but dog
        // inside dogma does not.
        s.Run("-FindText MatchCase=No WholeWord=Yes Find=dog SelectAll \"\"");

        Assert.True(s.Doc.Objects.FindId(word).IsSelected(false) > 0);
        Assert.Equal(0, s.Doc.Objects.FindId(part).IsSelected(false));
        Assert.Contains("Found 1 occurrences.", s.Text);
      }
    }

    [Fact]
    public void FindTextSelectAllWithAnEmptyFindTextEnds()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.Objects.AddText(TextEntity.Create("ab", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        // The empty find text matches before each character once.
        var run = System.Threading.Tasks.Task.Run(() => s.Run("-FindText SelectAll \"\""));
        // Wait returns false after 30 seconds, so a search that never steps past an empty match
        // becomes a failed test instead of a hung run.
        Assert.True(run.Wait(System.TimeSpan.FromSeconds(30)));
        Assert.Contains("Found 2 occurrences.", s.Text);
      }
    }

    [Fact]
    public void ScriptedFindTextReplacesTheNewFindTextAfterItChanges()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddText(TextEntity.Create("cat dog", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        // Find is changed after FindNext, and ReplaceAll uses the latest value: cat stays and dog
        // becomes fox.
        s.Run("-FindText MatchCase=No WholeWord=No Find=cat FindNext Find=dog Replace=fox ReplaceAll \"\"");
        Assert.Equal("cat fox", TextOf(s, id));
      }
    }

    [Fact]
    public void FindTextDialogReplacesAllWithTheTypedStrings()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddText(TextEntity.Create("red and red", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        System.EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // The first combo box takes the find text and the second the replacement; clicking
          // Replace all makes the change before the dialog is closed.
          var boxes = dialog.Children.OfType<Eto.Forms.ComboBox>().ToList();
          boxes[0].Text = "red";
          boxes[1].Text = "blue";
          dialog.Children.OfType<Eto.Forms.Button>().First(b => b.Text == "Replace all").PerformClick();
          dialog.Close();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        // The handler is removed in finally so that it does not answer dialogs in later tests.
        try { s.Run("FindText"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.Equal("blue and blue", TextOf(s, id));
      }
    }

    [Fact]
    public void FindTextWithoutTextObjectsSaysSoAndFails()
    {
      using (var s = new CommandsTests.Session())
      {
        // A lone point leaves the document without any text object, which makes the command print
        // its message and fail.
        s.Doc.Objects.AddPoint(new Point3d(1, 2, 3));
        s.Run("-FindText");
        Assert.Contains("This file contains no text objects. FindText can not run.", s.Text);
        Assert.Contains("Command FindText: Failure", s.Text);
      }
    }
  }
}
