/*
 * Drives the TheSwarm WinForms UI. Entry builds a SwarmEntry with author, project name,
 * description, a "mesh" keyword and a 24 by 24 icon filled with one colour. All walks a control
 * tree, and AddThroughEditor presses the panel's New Entry and fills and accepts the editor from a
 * timer. The tests cover keywords after a GH_IO chunk round trip, then the browser adding entries,
 * laying them out by name and writing a cache. They point the XDG folders at a temporary home so a
 * fresh SwarmRecord can read that cache back.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TheSwarm;
using Xunit;

namespace Tests
{
  public class TheSwarmTests
  {
    static SwarmEntry Entry(string project, string author, Color colour)
    {
      var entry = new SwarmEntry();
      entry.Author.Name = author;
      entry.Project.Name = project;
      entry.Project.Description = "About " + project;
      entry.Project.Keywords.Add("mesh");
      var icon = new Bitmap(24, 24);
      using (var g = Graphics.FromImage(icon)) g.Clear(colour);
      entry.Project.Icon = icon;
      return entry;
    }

    /// <summary>
    /// Yields each child before its own descendants, recursing through every level.
    /// </summary>
    static IEnumerable<Control> All(Control root)
    {
      foreach (Control c in root.Controls)
      {
        yield return c;
        foreach (var d in All(c)) yield return d;
      }
    }

    /// <summary>Runs the panel's "New Entry" button; the editor that opens is filled from the entry and accepted.</summary>
    static void AddThroughEditor(SwarmPanel panel, SwarmEntry typed)
    {
      // The timer is disposed as soon as ToolsNew returns, so its tick has to fire while ToolsNew
      // is still running and the editor is open.
      var timer = new Timer { Interval = 50 };
      timer.Tick += (s, e) =>
      {
        var editor = Application.OpenForms.OfType<SwarmItemEditor>().FirstOrDefault();
        // Early ticks may come before the editor has opened; those just wait for the next tick.
        if (editor == null) return;
        timer.Stop();
        editor.SwarmEntry = typed;
        // Single requires exactly one button whose DialogResult is OK on the editor, and throws
        // otherwise.
        All(editor).OfType<Button>().Single(b => b.DialogResult == DialogResult.OK).PerformClick();
      };
      timer.Start();
      panel.ToolsNew();
      timer.Dispose();
    }

    [Fact]
    public void AnEntryReadBackWithoutKeywordsTakesNewOnes()
    {
      var entry = Entry("Alpha Mesh", "ann", Color.Red);
      // Keywords are cleared before writing; after Read, adding "curve" must leave "curve" as the
      // only keyword.
      entry.Project.Keywords.Clear();
      var chunk = new GH_IO.Serialization.GH_LooseChunk("Entry");
      Assert.True(entry.Write(chunk));
      var read = new SwarmEntry();
      read.Read(chunk);
      Assert.Equal("Alpha Mesh", read.Project.Name);
      read.Project.Keywords.Add("curve");
      Assert.Equal(new[] { "curve" }, read.Project.Keywords);
    }

    [Fact]
    public void BrowserAddsSortsAndCachesEntries()
    {
      // The old XDG values are kept for the finally block, and the new ones point config and data
      // into a unique temp home.
      var saved = new[] { "XDG_CONFIG_HOME", "XDG_DATA_HOME" }.ToDictionary(k => k, Environment.GetEnvironmentVariable);
      var home = Path.Combine(Path.GetTempPath(), "swarm_" + Guid.NewGuid().ToString("N"));
      Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, "config"));
      Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, "data"));
      try
      {
        using (var browser = new SwarmBrowser())
        {
          browser.Show();
          // DoEvents lets the shown form handle its pending messages before Visible is checked.
          Application.DoEvents();
          Assert.True(browser.Visible);
          var panel = All(browser).OfType<SwarmPanel>().Single();
          Assert.Empty(panel.SwarmRecord.Entries);

          AddThroughEditor(panel, Entry("Zeta Tools", "bob", Color.Blue));
          AddThroughEditor(panel, Entry("Alpha Mesh", "ann", Color.Red));
          // Entries keep the order they were added in, not name order.
          Assert.Equal(new[] { "Zeta Tools", "Alpha Mesh" }, panel.SwarmRecord.Entries.Select(e => e.Project.Name));
          Assert.All(panel.SwarmRecord.Entries, e => Assert.True(e.IsValid));

          // Sorting by name sets the entries around the circle from the bottom in name order.
          panel.SortName();
          // Each angle is atan2(-X, -Y) moved into [0, 2π); for example X = 0, Y = -1 gives 0.
          // Alpha Mesh must lie within 0.5 rad of that start and Zeta Tools past 5.5, just short
          // of a full turn.
          var angle = panel.SwarmRecord.Entries.ToDictionary(e => e.Project.Name,
            e => (Math.Atan2(-e.m_gui.pos.X, -e.m_gui.pos.Y) + 2 * Math.PI) % (2 * Math.PI));
          Assert.InRange(angle["Alpha Mesh"], 0.0, 0.5);
          Assert.InRange(angle["Zeta Tools"], 5.5, 2 * Math.PI);

          browser.Close();
        }

        // A new record reads the cache written while the browser ran; its entries keep the added
        // order.
        var record = new SwarmRecord();
        Assert.True(record.LoadFromCache());
        Assert.Equal(new[] { "Zeta Tools", "Alpha Mesh" }, record.Entries.Select(e => e.Project.Name));
        var alpha = record.Entries[1];
        Assert.Equal("ann", alpha.Author.Name);
        Assert.Equal("About Alpha Mesh", alpha.Project.Description);
        Assert.Equal(new[] { "mesh" }, alpha.Project.Keywords);
        // Colors are compared as ARGB values because Color equality also compares names.
        Assert.Equal(Color.Red.ToArgb(), alpha.Project.Color.ToArgb());
        Assert.True(record.Age >= TimeSpan.Zero);
      }
      finally
      {
        // Restoring with SetEnvironmentVariable and a null value removes the variable, so one that
        // was unset stays unset.
        foreach (var pair in saved) Environment.SetEnvironmentVariable(pair.Key, pair.Value);
        if (Directory.Exists(home)) Directory.Delete(home, true);
      }
    }
  }
}
