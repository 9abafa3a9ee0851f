using System;
using System.Linq;
using Commands.Commands.Calc.Views;
using Commands.Commands.MacroEditorCommand;
using Eto.Headless;
using Rhino.DocObjects;
using Rhino.Geometry;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Xunit;

namespace Tests
{
  /// <summary>The feature folders of part 003: their commands run from the host's registry, their panels on the headless platform.</summary>
  [Collection("Host commands")]
  public class CommandsFeatureTests
  {
    static void RegisterCalculatorPanel()
    {
      // As the plug-in registers it at load.
      if (!Panels.IsPanelRegistered(CalculatorPanel.PanelId))
        Panels.RegisterPanel(null, typeof(CalculatorPanel), "Calculator", (System.Drawing.Icon)null, "", PanelType.System);
    }

    static void Press(Control panel, params string[] keys)
    {
      var buttons = ((Container)panel).Children.OfType<Button>().ToList();
      foreach (var key in keys)
        buttons.First(b => b.Text == key && IsShown(b, panel)).PerformClick();
    }

    // A button belongs to the calculator on show when its view is the panel's current content.
    static bool IsShown(Control c, Control panel)
    {
      for (var p = c.Parent; p != null && p != panel; p = p.Parent)
        if (p.Parent is Panel holder && holder.Content != p) return false;
      return true;
    }

    static string Display(Control panel)
    {
      return ((Container)panel).Children.OfType<TextBox>().First(t => IsShown(t, panel)).Text;
    }

    [Fact]
    public void CalcOpensTheCalculatorPanelAndItsKeysCompute()
    {
      using (var s = new CommandsTests.Session())
      {
        RegisterCalculatorPanel();
        s.Run("-Calc Show");
        Assert.True(Panels.IsPanelVisible(CalculatorPanel.PanelId));
        var panel = CalculatorPanel.Panel;
        Assert.NotNull(panel);
        Press(panel, "7", "+", "8", "x", "2", "=");
        Assert.Equal("30", Display(panel));
        s.Run("-Calc Hide");
        Assert.False(Panels.IsPanelVisible(CalculatorPanel.PanelId));
      }
    }

    [Fact]
    public void CalcRpnSwitchesThePanelToTheStackCalculator()
    {
      using (var s = new CommandsTests.Session())
      {
        RegisterCalculatorPanel();
        s.Run("-CalcRPN Show");
        var panel = CalculatorPanel.Panel;
        Press(panel, "3", "Enter", "4", "-", "2", "÷");
        Assert.Equal("-0.5", Display(panel));
        s.Run("-CalcRPN Hide");
      }
    }
    [Fact]
    public void MacroEditorPanelRunsTheTypedMacro()
    {
      using (var s = new CommandsTests.Session())
      {
        // As the plug-in registers it at load.
        if (!Panels.IsPanelRegistered(MacroEditorPanel.PanelId))
          Panels.RegisterPanel(null, typeof(MacroEditorPanel), "Macro Editor", (System.Drawing.Icon)null, "");
        s.Run("-MacroEditor Visible=Yes \"\"");
        Assert.True(Panels.IsPanelVisible(MacroEditorPanel.PanelId));
        var panel = Panels.GetPanel<MacroEditorPanel>(s.Doc);
        panel.Children.OfType<TextArea>().Single().Text = "Point 4,5,6";
        panel.Children.OfType<Button>().First(b => b.ToolTip == "Run").PerformClick();
        var point = Assert.IsType<PointObject>(Assert.Single(s.Doc.Objects));
        Assert.Equal(new Point3d(4, 5, 6), point.PointGeometry.Location);
        s.Run("-MacroEditor Visible=No \"\"");
        Assert.False(Panels.IsPanelVisible(MacroEditorPanel.PanelId));
      }
    }

    [Fact]
    public void PointCloudAnalysisColoursThePointsByValueOnOk()
    {
      using (var s = new CommandsTests.Session())
      {
        var cloud = new PointCloud();
        for (int i = 0; i < 3; i++)
        {
          cloud.Add(new Point3d(i, 0, 0));
          cloud[i].PointValue = 5.0 * i;
        }
        var id = s.Doc.Objects.AddPointCloud(cloud);
        EventHandler<ShowingEventArgs> ok = (sender, e) => (e.Widget as Rhino.UI.Forms.CommandDialog)?.OkButton.PerformClick();
        HeadlessPlatform.Showing += ok;
        try { s.Run("TestPointCloudAnalysis " + id + " \"\""); }
        finally { HeadlessPlatform.Showing -= ok; }
        Assert.Contains("Applied analysis colors to 1 point cloud(s).", s.Text);
        var colored = (PointCloud)s.Doc.Objects.FindId(id).Geometry;
        Assert.True(colored.ContainsColors);
        var low = colored[0].Color;
        var high = colored[2].Color;
        Assert.True(low.B > low.R, "the lowest value takes the blue end of the ramp");
        Assert.True(high.R > high.B, "the highest value takes the red end of the ramp");
      }
    }

    [Fact]
    public void GeometricToleranceRefusesWithoutItsSymbolFont()
    {
      using (var s = new CommandsTests.Session())
      {
        // The symbol font is not installed here: the command says so before any dialog opens.
        int shown = 0;
        EventHandler<ShowingEventArgs> count = (sender, e) => shown++;
        HeadlessPlatform.Showing += count;
        try { s.Run("GeometricTolerance"); }
        finally { HeadlessPlatform.Showing -= count; }
        Assert.Contains("Geometric tolerance font missing.", s.Text);
        Assert.Equal(0, shown);
        Assert.Empty(s.Doc.Objects);
      }
    }
  }
}
