/*
 * Types commands into a test session and checks the outcome in the document, in the command-line
 * text, in host settings or in a panel's Eto controls. Panels that the plug-in registers at load
 * are registered here first when absent, then found by id and worked through their children:
 * buttons pressed by text, text boxes and grid rows read. Some commands take their input from
 * properties set on their singleton instance before the run, and the tests check that those are
 * cleared afterwards. Dialogs are answered from Showing handlers detached in finally, and toggled
 * host settings are put back by toggling again or restoring a saved value.
 */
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
    /// <summary>
    /// The check keeps repeated tests from registering the same panel twice in one host.
    /// </summary>
    static void RegisterCalculatorPanel()
    {
      // As the plug-in registers it at load.
      if (!Panels.IsPanelRegistered(CalculatorPanel.PanelId))
        Panels.RegisterPanel(null, typeof(CalculatorPanel), "Calculator", (System.Reflection.Assembly)null, "", PanelType.System);
    }

    /// <summary>
    /// Clicks each key in order. The buttons are collected once, and each key takes the first
    /// button with that text on the view now shown; First throws if none matches.
    /// </summary>
    static void Press(Control panel, params string[] keys)
    {
      var buttons = ((Container)panel).Children.OfType<Button>().ToList();
      foreach (var key in keys)
        buttons.First(b => b.Text == key && IsShown(b, panel)).PerformClick();
    }

    // A button belongs to the calculator on show when its view is the panel's current content.
    static bool IsShown(Control c, Control panel)
    {
      // The loop walks up from the control to the panel. An ancestor that sits in a Panel showing
      // some other content means the control is on a hidden view, so a "7" on both the standard
      // and the stack calculator resolves to the visible one.
      for (var p = c.Parent; p != null && p != panel; p = p.Parent)
        if (p.Parent is Panel holder && holder.Content != p) return false;
      return true;
    }

    static string Display(Control panel)
    {
      // The display is the first text box on the shown view.
      return ((Container)panel).Children.OfType<TextBox>().First(t => IsShown(t, panel)).Text;
    }

    /// <summary>
    /// 7 + 8 x 2 = must show 30, which is (7 + 8) × 2 worked left to right rather than 7 + 16 = 23
    /// by precedence.
    /// </summary>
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

    /// <summary>
    /// On the stack calculator, 3 Enter 4 - gives 3 - 4 = -1, and then 2 ÷ gives -1 / 2 = -0.5.
    /// </summary>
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
      // Visible=Yes opens the panel, then the macro typed into its text area is run from the
      // button whose tooltip is Run. The single object it adds must be a point at 4,5,6.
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
        // The three points carry values 0, 5 and 10, so the first and last take the two ends of
        // the colour ramp.
        var cloud = new PointCloud();
        for (int i = 0; i < 3; i++)
        {
          cloud.Add(new Point3d(i, 0, 0));
          cloud[i].PointValue = 5.0 * i;
        }
        var id = s.Doc.Objects.AddPointCloud(cloud);
        // Any command dialog is confirmed at once; the null-conditional skips other widgets.
        EventHandler<ShowingEventArgs> ok = (sender, e) => (e.Widget as Rhino.UI.Forms.CommandDialog)?.OkButton.PerformClick();
        HeadlessPlatform.Showing += ok;
        try { s.Run("TestPointCloudAnalysis " + id + " \"\""); }
        finally { HeadlessPlatform.Showing -= ok; }
        // The count in the message matches the single cloud picked.
        Assert.Contains("Applied analysis colors to 1 point cloud(s).", s.Text);
        var colored = (PointCloud)s.Doc.Objects.FindId(id).Geometry;
        Assert.True(colored.ContainsColors);
        var low = colored[0].Color;
        var high = colored[2].Color;
        Assert.True(low.B > low.R, "the lowest value takes the blue end of the ramp");
        Assert.True(high.R > high.B, "the highest value takes the red end of the ramp");
      }
    }

    /// <summary>
    /// Adds a definition holding one point and an instance of it moved by (1, 2, 3). The instance's
    /// Part user string contains a comma, so the CSV export must quote it.
    /// </summary>
    static Guid AddTaggedBlock(RhinoDoc doc)
    {
      int index = doc.InstanceDefinitions.Add("Unit", "", Point3d.Origin, new GeometryBase[] { new Point(Point3d.Origin) });
      var attributes = new ObjectAttributes();
      attributes.SetUserString("Part", "A, 1");
      return doc.Objects.AddInstanceObject(index, Transform.Translation(1, 2, 3), attributes);
    }

    [Fact]
    public void ExportBlockAttributesWritesTheBlockPropertiesAndAttributesAsCsv()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddTaggedBlock(s.Doc);
        var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "blocks-" + Guid.NewGuid().ToString("N") + ".csv");
        try
        {
          // The block id, Enter to end the pick, then the output path.
          s.Run("-ExportBlockAttributes " + id + " \"\" " + path);
          Assert.Contains("File successfully saved as", s.Text);
          var lines = System.IO.File.ReadAllLines(path);
          Assert.Equal(2, lines.Length);
          // Only the header's column count is compared: ten block properties followed by the Part
          // attribute.
          Assert.Equal("Name,Description,URL,URL Description,Id,Layer,X,Y,Z,Nesting level,Part".Split(',').Length, lines[0].Split(',').Length);
          // Description, URL and URL description are empty for this block.
          Assert.StartsWith("Unit,,,,", lines[1]);
          // X, Y and Z come from the translation, the nesting level is 1, and the attribute is
          // quoted because of its comma.
          Assert.Contains(",1.0,2.0,3.0,1,\"A, 1\"", lines[1]);
        }
        finally { System.IO.File.Delete(path); }
      }
    }

    [Fact]
    public void ExportBlockAttributesDialogChoosesTheColumns()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddTaggedBlock(s.Doc);
        var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "blocks-" + Guid.NewGuid().ToString("N") + ".csv");
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (e.Widget is Rhino.UI.Forms.CommandDialog dialog)
          {
            // Keep the block name and the attribute only, then OK.
            var vm = dialog.GetType().GetProperty("ViewModel").GetValue(dialog);
            foreach (var name in new[] { "BlockPropertiesCollection", "BlockAttributesCollection" })
              foreach (var item in (System.Collections.IEnumerable)vm.GetType().GetProperty(name).GetValue(vm))
              {
                var itemName = (string)item.GetType().GetProperty("Name").GetValue(item);
                // Every item in both collections is set, so all columns except Name and Part are
                // cleared.
                item.GetType().GetProperty("Selected").SetValue(item, itemName == "Name" || itemName == "Part");
              }
            dialog.OkButton.PerformClick();
          }
          else if (e.Widget is SaveFileDialog save)
          {
            save.FileName = path;
            e.Result = DialogResult.Ok;
          }
        };
        HeadlessPlatform.Showing += answer;
        try
        {
          // The bare run below is given no id, so the block is selected beforehand.
          s.Doc.Objects.Select(id);
          s.Run("ExportBlockAttributes");
          // Only the two kept columns appear, with the comma-holding value quoted.
          Assert.Equal(new[] { "Name,Part", "Unit,\"A, 1\"" }, System.IO.File.ReadAllLines(path));
        }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          System.IO.File.Delete(path);
        }
      }
    }
    [Fact]
    public void AlerterPageSetsTheWatchAndRunsTheCommandsWhenTheWatchedCommandEnds()
    {
      using (var s = new CommandsTests.Session())
      {
        // The command's instance must exist before its page can store settings for it.
        Assert.NotNull(Commands.Commands.Alerter.AlerterCommand.Instance); // made by the registry
        // The Options page the plug-in adds: its view model writes the command's settings on Apply.
        var pageType = typeof(Commands.Commands.Alerter.AlerterCommand).Assembly.GetType("Commands.Commands.Alerter.AlerterPage");
        // NewHost is a static method of the internal page type, reached by reflection; its host
        // exposes the page's controls and its Apply step.
        var host = (Rhino.UI.Internal.OptionsPages.OptionsPageHost)pageType.GetMethod("NewHost").Invoke(null, null);
        var page = (Container)host.PageControl;
        var boxes = page.Children.OfType<CheckBox>().ToList();
        boxes.Single(b => b.Text == "Enable command alerting").Checked = true;
        boxes.Single(b => b.Text == "Run Rhino commands").Checked = true;
        var areas = page.Children.OfType<TextArea>().ToList();
        // The text areas are taken by their order on the page: the first holds the watched
        // command, the second the commands to run.
        areas[0].Text = "Point";
        areas[1].Text = "Point 9,9,9";
        try
        {
          // OnApply must report success for the settings to count as written.
          Assert.True(host.OnApply());
          s.Run("Point 1,1,1");
          // The alert runs when the host next idles.
          typeof(RhinoApp).GetMethod("RaiseIdle", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).Invoke(null, null);
          var xs = s.Doc.Objects.OfType<PointObject>().Select(p => p.PointGeometry.Location.X).OrderBy(x => x).ToArray();
          // The typed point at x = 1 plus the alert's point at x = 9.
          Assert.Equal(new[] { 1.0, 9.0 }, xs);
        }
        finally { Commands.Commands.Alerter.AlerterCommand.Instance.Enabled = false; }
      }
    }
    [Fact]
    public void RestoreLayerStateRestoresTheSavedLayerSettings()
    {
      using (var s = new CommandsTests.Session())
      {
        int index = s.Doc.Layers.Add("Walls", System.Drawing.Color.Red);
        // The state is saved while Walls is visible and red.
        s.Doc.NamedLayerStates.Save("Plan", Guid.Empty);
        var layer = s.Doc.Layers[index];
        // The changed copy takes the layer's attributes, then the table entry is replaced through
        // Modify with a hidden, blue version.
        var changed = new Layer();
        changed.CopyAttributesFrom(layer);
        changed.IsVisible = false;
        changed.Color = System.Drawing.Color.Blue;
        s.Doc.Layers.Modify(changed, index, true);

        // The layer state manager fills in the command's request, then runs it by name.
        var command = Commands.Commands.LayerStateManager.RestoreLayerStateCommand.Instance;
        command.Name = "Plan";
        // Only visibility is requested, so the colour should stay blue.
        command.Properties = Rhino.DocObjects.Tables.RestoreLayerProperties.Visible;
        s.Run("RestoreLayerState");
        Assert.Contains("Layer state \"Plan\" restored.", s.Text);
        Assert.True(s.Doc.Layers[index].IsVisible);
        Assert.Equal(System.Drawing.Color.Blue.ToArgb(), s.Doc.Layers[index].Color.ToArgb()); // colour not asked for
        Assert.Null(command.Name); // the request is used once

        // With the request cleared by the first run, a second run has nothing to restore.
        s.Run("RestoreLayerState");
        Assert.Contains("Command RestoreLayerState: Nothing", s.Text);
      }
    }
    [Fact]
    public void SetActiveLayoutActivatesTheRequestedPageView()
    {
      using (var s = new CommandsTests.Session())
      {
        var first = s.Doc.Views.AddPageView("Sheet 1");
        var second = s.Doc.Views.AddPageView("Sheet 2");
        s.Doc.Views.ActiveView = first;
        // The Layouts panel asks for a page by its serial number, then runs the command by name.
        Commands.Commands.Layouts.SetActiveLayoutCommand.Instance.PageViewRuntimeSerialNumber = second.RuntimeSerialNumber;
        s.Run("SetActiveLayout");
        Assert.Same(second, s.Doc.Views.ActiveView);
        // The serial number is reset to 0 after the run, so a later run without a request does not
        // reuse it.
        Assert.Equal(0u, Commands.Commands.Layouts.SetActiveLayoutCommand.Instance.PageViewRuntimeSerialNumber);
        // The command keeps itself out of the commands Enter repeats.
        Assert.Contains("SetActiveLayout", Rhino.ApplicationSettings.NeverRepeatList.CommandNames());
      }
    }
      [Fact]
    public void ViewCaptureToClipboardTakesItsSizeFromTheOptionsAndKeepsItForTheDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        // An 800 by 600 Top view gives the size the capture starts from.
        s.Doc.Views.Add("Top", Rhino.Display.DefinedViewportProjection.Top, new System.Drawing.Rectangle(0, 0, 800, 600), false);
        // Scripted: the size starts from the 800 x 600 viewport; a new width keeps the aspect ratio.
        s.Run("-ViewCaptureToClipboard LockApectRatio=Yes Width=400 \"\"");
        Assert.Contains("Command ViewCaptureToClipboard: Success", s.Text);
        // Interactive: the dialog's panel shows the kept size in pixels; its OK captures.
        string pixels = null;
        EventHandler<ShowingEventArgs> ok = (sender, e) =>
        {
          if (e.Widget is Rhino.UI.Forms.CommandDialog dialog)
          {
            var model = dialog.DataContext;
            pixels = (string)model.GetType().GetProperty("ResolutionInPixels").GetValue(model);
            // Switching the unit to Inches and back to Pixels must leave the shown size unchanged.
            model.GetType().GetProperty("Unit").SetValue(model, Enum.Parse(model.GetType().GetProperty("Unit").PropertyType, "Inches"));
            model.GetType().GetProperty("Unit").SetValue(model, Enum.Parse(model.GetType().GetProperty("Unit").PropertyType, "Pixels"));
            Assert.Equal(pixels, (string)model.GetType().GetProperty("ResolutionInPixels").GetValue(model));
            dialog.OkButton.PerformClick();
          }
        };
        HeadlessPlatform.Showing += ok;
        try { s.Run("ViewCaptureToClipboard"); }
        finally { HeadlessPlatform.Showing -= ok; }
        // The dialog shows the 400 x 300 size kept from the scripted run.
        Assert.Equal("400 x 300 pixels", pixels);
        // EndsWith checks that the success line is the last output of the interactive run.
        Assert.EndsWith("Command ViewCaptureToClipboard: Success" + Environment.NewLine, s.Text);
      }
    }
      [Fact]
    public void MissingAssetsReportsTheLinkedBlockWhoseFileIsGone()
    {
      using (var s = new CommandsTests.Session())
      {
        // The path is under a fresh GUID name and is never created, so the link points at a
        // missing file.
        var missing = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gone-" + Guid.NewGuid().ToString("N") + ".3dm");
        int index = s.Doc.InstanceDefinitions.Add("Linked", "", Point3d.Origin, new GeometryBase[] { new Point(Point3d.Origin) });
        s.Doc.InstanceDefinitions.ModifySourceArchive(index, Rhino.FileIO.FileReference.CreateFromFullPath(missing), InstanceDefinitionUpdateType.Linked, true);
        // The status bar asks the command's callback for its tooltip.
        using (var args = new Rhino.Runtime.NamedParametersEventArgs())
        {
          // The callback is told which document to check through the docSerial parameter.
          args.Set("docSerial", s.Doc.RuntimeSerialNumber);
          Rhino.Runtime.HostUtils.ExecuteNamedCallback("Rhino.MissingAssets.DocumentMissingAssetsInfo", args);
          // Both the flag and the tooltip text are read back from the same arguments object.
          Assert.True(args.TryGetBool("hasMissingAssets", out bool has) && has);
          Assert.True(args.TryGetString("tooltip", out string tooltip));
          Assert.Contains("1 missing block definition(s)", tooltip);
        }
        // The command's dialog lists the file on its Blocks page; Continue closes it.
        string[] listed = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (e.Widget is Dialog<bool> dialog)
          {
            // Each tab shows its count; tabs with nothing to report are left out.
            var page = dialog.Children.OfType<TabControl>().Single().Pages.Single(p => p.Text == "Blocks (1)");
            var tree = page.Children.OfType<TreeGridView>().Single();
            // Each tree item's Name is read by reflection and should be the missing file's full
            // path.
            listed = ((TreeGridItemCollection)tree.DataStore).Cast<TreeGridItem>().Select(i => (string)i.GetType().GetProperty("Name").GetValue(i)).ToArray();
            dialog.Children.OfType<Button>().Single(b => b.Text == "Continue").PerformClick();
          }
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("MissingAssets"); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.Equal(new[] { missing }, listed);
        Assert.Contains("Command MissingAssets: Success", s.Text);
      }
    }
      [Fact]
    public void WindowLayoutImportsALayoutFileAndRestoresItByName()
    {
      using (var s = new CommandsTests.Session())
      {
        // A unique folder holds a minimal layout file named Drafting.rhw.
        var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "layouts-" + Guid.NewGuid().ToString("N"));
        System.IO.Directory.CreateDirectory(folder);
        var file = System.IO.Path.Combine(folder, "Drafting.rhw");
        System.IO.File.WriteAllText(file, "<layout />");
        try
        {
          s.Run("-WindowLayout Import " + file + " \"\"");
          // The imported layout takes the file's name without its extension.
          Assert.Contains("Window layout \"Drafting\" imported.", s.Text);
          // Typed in lower case, the name still restores Drafting.
          s.Run("-WindowLayout drafting");
          Assert.Equal("Drafting", Rhino.UI.Internal.TabPanels.WindowLayouts.Current.Name);
          Assert.Contains("Command WindowLayout: Success", s.Text);
          // An unknown name reports that it was not found and fails the command.
          s.Run("-WindowLayout Missing");
          Assert.Contains("Window layout \"Missing\" not found.", s.Text);
          Assert.Contains("Command WindowLayout: Failure", s.Text);
        }
        finally { System.IO.Directory.Delete(folder, true); }
      }
    }

    [Fact]
    public void PointDeviationReportsTheDistancesOfPointsToABrep()
    {
      using (var s = new CommandsTests.Session())
      {
        var loop = new Polyline(new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), new Point3d(0, 0, 0) });
        var brep = s.Doc.Objects.AddBrep(Brep.CreatePlanarBreps(loop.ToPolylineCurve(), 0.001)[0]);
        // The first three points sit 0.1, 0.2 and 0.3 above the square, and the fourth sits 50
        // above it.
        var points = new[] { new Point3d(5, 5, 0.1), new Point3d(2, 2, 0.2), new Point3d(7, 3, 0.3), new Point3d(5, 5, 50) }.Select(p => s.Doc.Objects.AddPoint(p));
        // The far point lies beyond the ignore distance and is not evaluated.
        s.Run("-PointDeviation " + string.Join(" ", points) + " \"\" " + brep + " \"\" Deviations Ignore=5 \"\" \"\"");
        Assert.Contains("Total points: 4", s.Text);
        Assert.Contains("Evaluated points: 3", s.Text);
        // The mean of 0.1, 0.2 and 0.3 is 0.2.
        Assert.Contains("Average distance: 0.2", s.Text);
        // With the n - 1 divisor, (0.1² + 0 + 0.1²) / 2 = 0.01, whose root is 0.1.
        Assert.Contains("Standard deviation: 0.1", s.Text);
        Assert.Contains("Maximum distance: 0.3", s.Text);
        Assert.Contains("Minimum distance: 0.1", s.Text);
        Assert.Contains("Command PointDeviation: Success", s.Text);
      }
    }

    [Fact]
    public void PointDeviationMeasuresPointsToTheSurfaceOfASphere()
    {
      using (var s = new CommandsTests.Session())
      {
        // The sphere has radius 5 and is centred on the origin.
        var sphere = s.Doc.Objects.AddBrep(new Sphere(Point3d.Origin, 5).ToRevSurface().ToBrep());
        // 0.5 above the north pole, 1 off the equator at the seam and 0.3 off it on the far side.
        var points = new[] { new Point3d(0, 0, 5.5), new Point3d(6, 0, 0), new Point3d(0, -5.3, 0) }.Select(p => s.Doc.Objects.AddPoint(p));
        s.Run("-PointDeviation " + string.Join(" ", points) + " \"\" " + sphere + " \"\" Deviations Ignore=5 \"\" \"\"");
        Assert.Contains("Evaluated points: 3", s.Text);
        // (0.5 + 1 + 0.3) / 3 = 0.6.
        Assert.Contains("Average distance: 0.6", s.Text);
        Assert.Contains("Maximum distance: 1", s.Text);
        Assert.Contains("Minimum distance: 0.3", s.Text);
      }
    }

    [Fact]
    public void SaveWindowLayoutCommandStoresTheLayoutUnderTheTypedName()
    {
      using (var s = new CommandsTests.Session())
      {
        // A fresh GUID in the name keeps this layout apart from any saved earlier.
        var name = "Saved " + Guid.NewGuid().ToString("N");
        s.Run("-SaveWindowLayoutCommand \"" + name + "\"");
        var layout = Rhino.UI.Internal.TabPanels.WindowLayouts.FromName(name);
        Assert.NotNull(layout);
        // Saving again under the same name updates that layout rather than adding another.
        s.Run("-SaveWindowLayoutCommand \"" + name + "\"");
        // Single fails if the second save added a second layout of that name.
        Assert.Single(Rhino.UI.Internal.TabPanels.WindowLayouts.Items.Values, l => l.Name == name);
        Assert.DoesNotContain("Command SaveWindowLayoutCommand: Failure", s.Text);
      }
    }

    [Fact]
    public void ToggleSidebarCommandsFlipTheSidebarOfTheirSide()
    {
      using (var s = new CommandsTests.Session())
      {
        // The dock sites are taken from the session's document, and the left and right ones are
        // looked up by location.
        var sites = Rhino.UI.Internal.TabPanels.TabPanelDockSites.FromDocument(s.Doc);
        var left = sites.FromControlBarDockLocation(Rhino.UI.Internal.TabPanels.IO.ControlBarDockLocation.left);
        var right = sites.FromControlBarDockLocation(Rhino.UI.Internal.TabPanels.IO.ControlBarDockLocation.right);
        s.Run("ToggleLeftSidebar");
        Assert.True(left.AutoHide);
        // Only the left sidebar changes, while the right one keeps its state.
        Assert.False(right.AutoHide);
        // A second run flips the left sidebar back, leaving the host as it was.
        s.Run("ToggleLeftSidebar");
        Assert.False(left.AutoHide);
      }
    }

    [Fact]
    public void ToolbarSystemSettingsAreToggledAndReported()
    {
      using (var s = new CommandsTests.Session())
      {
        bool before = Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewWindowLayouts;
        // The command flips the setting and reports its new state; the second run flips it back.
        s.Run("TestNewWindowLayout");
        Assert.Equal(!before, Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewWindowLayouts);
        Assert.Contains(before ? "UseNewWindowLayouts is disabled" : "UseNewWindowLayouts is enabled", s.Text);
        s.Run("TestNewWindowLayout");
        Assert.Equal(before, Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewWindowLayouts);

        string shown = null;
        // The handler keeps the text of whatever message is shown.
        EventHandler<ShowingEventArgs> read = (sender, e) => shown = e.Text;
        HeadlessPlatform.Showing += read;
        try
        {
          Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars = false;
          s.Run("TestWhichToolbars");
          Assert.Equal("You are using the OLD system.", shown);
          Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars = true;
          s.Run("TestWhichToolbars");
          Assert.Equal("You are using the NEW system.", shown);
        }
        finally { HeadlessPlatform.Showing -= read; }
      }
    }

    [Fact]
    public void ZebraDialogSendsItsPresetToTheDisplay()
    {
      using (var s = new CommandsTests.Session())
      {
        bool before = Rhino.ApplicationSettings.ZebraAnalysisSettings.UseIsoDrawEffectSettings;
        // Run twice, the toggle leaves the setting as it found it.
        s.Run("TestToggleZebra");
        Assert.Equal(!before, Rhino.ApplicationSettings.ZebraAnalysisSettings.UseIsoDrawEffectSettings);
        Assert.Contains(before ? "Using Old Zebra UI" : "Using New Zebra UI", s.Text);
        s.Run("TestToggleZebra");

        // On its first opening the dialog applies its preset through its view model and sliders,
        // which hand the settings to the display.
        s.Run("TestZebra2");
        // The display's settings are read from a non-public static property of the
        // UnsafeNativeMethods type in the RhinoCommon assembly.
        var settings = (Rhino.Display.IsoDrawEffect)typeof(RhinoDoc).Assembly.GetType("UnsafeNativeMethods")
          .GetProperty("Zebra2Settings", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).GetValue(null);
        // The preset is expected to give slanted stripes at frequency 40 with a gap size of 0.5.
        Assert.Equal(Rhino.Display.IsoDrawMode.Slanted, settings.DrawMode);
        Assert.Equal(40, settings.Frequency);
        Assert.Equal(0.5, settings.GapSize, 9);
      }
    }

    [Fact]
    public void NewTabPanelsAreSwitchedForTheNextStartAndTheHostCloses()
    {
      using (var s = new CommandsTests.Session())
      {
        // The host ends after each of these commands (RunLine answers false).
        Assert.False(s.Registry.RunLine("TestDisableNewTabPanels"));
        Assert.False(Rhino.UI.Internal.TabPanels.TabPanelSettings.UseNewTabPanels);
        Assert.False(s.Registry.RunLine("TestEnableNewTabPanels"));
        // The enable command sets UseNewTabPanels again after the disable.
        Assert.True(Rhino.UI.Internal.TabPanels.TabPanelSettings.UseNewTabPanels);
        // Other commands leave the host running.
        Assert.True(s.Registry.RunLine("TestWhichToolbars"));
      }
    }

    [Fact]
    public void PopupToolbarAsksTheHostToOpenTheNamedToolbar()
    {
      using (var s = new CommandsTests.Session())
      {
        string name = null; uint sn = 0;
        // The registered callback records the toolbar name and document serial number that the
        // command passes.
        Rhino.Runtime.HostUtils.RegisterNamedCallback("Rhino.UI.Internal.NamedCallbacks.PopUpToolBar", (sender, e) =>
        {
          e.TryGetString("toolBarName", out name);
          e.TryGetUnsignedInt("docSN", out sn);
        });
        s.Run("-PopupToolbar Main");
        Assert.Equal("Main", name);
        // The serial number must be that of the session's document.
        Assert.Equal(s.Doc.RuntimeSerialNumber, sn);
        Assert.Contains("Command PopupToolbar: Success", s.Text);
      }
    }
    /// <summary>
    /// The container is looked up by name on each call rather than kept.
    /// </summary>
    static Rhino.UI.Internal.TabPanels.TabPanelCollection DragStrengthContainer()
    {
      return Rhino.UI.Internal.TabPanels.TabPanelCollections.FromName("Drag Strength");
    }

    [Fact]
    public void ContainersListsAndShowsAContainerByName()
    {
      using (var s = new CommandsTests.Session())
      {
        // List prints each container with its panels, and Show with a lower-case name finds Drag
        // Strength regardless of case.
        s.Run("-Containers List Show \"drag strength\" Show \"\"");
        // Carriage returns are removed so the expected text matches regardless of line endings.
        Assert.Contains("Drag Strength\n\tPanel:\tDrag Strength", s.Text.Replace("\r", ""));
        Assert.Contains("Container 'Drag Strength' shown", s.Text);
        Assert.True(DragStrengthContainer().State(s.Doc).IsVisible);
        // Enter toggles; an unknown name fails the command.
        s.Run("-Containers Show \"Drag Strength\" \"\" \"\"");
        Assert.False(DragStrengthContainer().IsVisible);
        s.Run("-Containers Show Nowhere");
        Assert.Contains("Container not found", s.Text);
        Assert.Contains("Command Containers: Failure", s.Text);
      }
    }

    [Fact]
    public void ShowContainersShowsAndHidesByDockBarId()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = DragStrengthContainer().DockBarId;
        // The container is addressed by its dock bar id rather than by name.
        s.Run("-ShowContainers " + id + " Show");
        Assert.True(DragStrengthContainer().IsVisible);
        s.Run("-ShowContainers " + id + " Hide");
        Assert.False(DragStrengthContainer().IsVisible);
        Assert.Contains("Container 'Drag Strength' hidden", s.Text);
      }
    }

    [Fact]
    public void CloseAllContainersAndDockBarsHideOnlyAfterThreeYeses()
    {
      using (var s = new CommandsTests.Session())
      {
        Rhino.UI.Internal.TabPanels.TabPanelDockBars.Show(s.Doc, DragStrengthContainer().DockBarId, true);
        // A No at the third confirmation leaves the container shown.
        s.Run("CloseAllContainers Yes Yes No");
        Assert.True(DragStrengthContainer().IsVisible);
        s.Run("CloseAllContainers Yes Yes Yes");
        Assert.False(DragStrengthContainer().IsVisible);
        // The command line's own bar stays when every dock bar closes.
        Rhino.UI.Internal.TabPanels.TabPanelDockBars.Show(s.Doc, DragStrengthContainer().DockBarId, true);
        s.Run("CloseAllDockBars Yes Yes Yes");
        Assert.False(DragStrengthContainer().IsVisible);
        bool commandBarShown = false;
        // Enumerate visits every dock bar; commandBarShown takes the visibility of the
        // command-line dock bar.
        Rhino.UI.Internal.TabPanels.TabPanelDockBars.Enumerate((id, bar) => { if (bar.IsCommandDockBar) commandBarShown = bar.Visible(s.Doc); });
        Assert.True(commandBarShown);
      }
    }

    [Fact]
    public void DockBarsBrowserShowsTheCheckedBarsOnOk()
    {
      using (var s = new CommandsTests.Session())
      {
        EventHandler<ShowingEventArgs> check = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // The dialog's content is a StackLayout, and its check boxes are found by their text.
          var box = ((StackLayout)dialog.Content).Items.Select(i => i.Control).OfType<CheckBox>().First(b => b.Text == "Drag Strength");
          box.Checked = true;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += check;
        try { s.Run("DockBars"); }
        finally { HeadlessPlatform.Showing -= check; }
        Assert.Contains("Command DockBars: Success", s.Text);
        Assert.True(DragStrengthContainer().IsVisible);
      }
    }
    static object[] GridRows(Control panel)
    {
      // Rows come from the first grid on the panel, cast from its DataStore.
      var grid = ((Container)panel).Children.OfType<GridView>().First();
      return ((System.Collections.IEnumerable)grid.DataStore).Cast<object>().ToArray();
    }

    /// <summary>
    /// Unboxes the named property as a double, so the cast throws if the property has another type.
    /// </summary>
    static double RowValue(object row, string name) { return (double)row.GetType().GetProperty(name).GetValue(row); }

    [Fact]
    public void GlobalEdgeContinuityListsTheBoxEdgesAsCreases()
    {
      using (var s = new CommandsTests.Session())
      {
        // As the plug-in registers it at load.
        var panelId = global::Commands.Commands.GlobalEdgeContinuity.GECPanel.PanelId;
        if (!Panels.IsPanelRegistered(panelId))
          Panels.RegisterPanel(null, typeof(global::Commands.Commands.GlobalEdgeContinuity.GECPanel), "Global Edge Continuity", (System.Drawing.Icon)null, "");
        // The box measures 4 by 3 by 2, so its twelve edges each join two faces.
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 3, 2))));
        s.Run("GlobalEdgeContinuity " + id + " \"\"");
        Assert.True(Panels.IsPanelVisible(panelId), s.Text);
        var rows = GridRows(global::Commands.Commands.GlobalEdgeContinuity.GECPanel.FromDocument(s.Doc.RuntimeSerialNumber));
        // The box's twelve edges join their faces without a gap, at right angles.
        Assert.Equal(12, rows.Length);
        foreach (var row in rows)
        {
          Assert.True(RowValue(row, "Dist") < 1e-6);
          // Adjacent faces of a box meet at 90 degrees.
          Assert.Equal(90.0, RowValue(row, "Tan"), 3);
        }
      }
    }

    [Fact]
    public void GlobalEdgeContinuityListsOnlyTheEdgeTwoSquaresShare()
    {
      using (var s = new CommandsTests.Session())
      {
        var panelId = global::Commands.Commands.GlobalEdgeContinuity.GECPanel.PanelId;
        if (!Panels.IsPanelRegistered(panelId))
          Panels.RegisterPanel(null, typeof(global::Commands.Commands.GlobalEdgeContinuity.GECPanel), "Global Edge Continuity", (System.Drawing.Icon)null, "");
        // Two unit squares share the edge x = 1, from y = 0 to y = 1.
        var a = s.Doc.Objects.AddBrep(Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0), 0.001));
        var b = s.Doc.Objects.AddBrep(Brep.CreateFromCornerPoints(new Point3d(1, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 1, 0), new Point3d(1, 1, 0), 0.001));
        s.Run("GlobalEdgeContinuity " + a + " " + b + " \"\"");
        // The free edges beside the other square (meeting it at a corner) are no pair.
        var row = Assert.Single(GridRows(global::Commands.Commands.GlobalEdgeContinuity.GECPanel.FromDocument(s.Doc.RuntimeSerialNumber)));
        Assert.True(RowValue(row, "Dist") < 1e-6);
        // Both squares lie in the same plane, so the angle across the shared edge is 0.
        Assert.Equal(0.0, RowValue(row, "Tan"), 3);
      }
    }
    [Fact]
    public void ScriptedPatchFillsTheSquareOfFourLines()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 10 by 10 square of lines lies in the XY plane.
        var corners = new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0) };
        var ids = Enumerable.Range(0, 4).Select(i => s.Doc.Objects.AddCurve(new LineCurve(corners[i], corners[(i + 1) % 4]))).ToList();
        // The command picks its constraints through a nested run of itself, which reads the
        // typed lines as a user types them: the curves and Enter, Enter to end the picking,
        // Enter to accept the patch.
        Console.SetIn(new System.IO.StringReader(string.Join(" ", ids) + "\n\n\n\n"));
        s.Run("-Patch");
        var patch = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().SingleOrDefault();
        Assert.True(patch != null, s.Text);
        var box = patch.GetBoundingBox(false);
        Assert.Equal(0.0, box.Min.X, 3);
        Assert.Equal(10.0, box.Max.Y, 3);
        // A zero-thickness box shows that the patch stays flat in the plane of the lines.
        Assert.Equal(0.0, box.Max.Z - box.Min.Z, 3);
      }
    }

    [Fact]
    public void ScriptedPatchFillsAClosedSquareOutline()
    {
      using (var s = new CommandsTests.Session())
      {
        // The second point is a corner at √8 from the centre (2, 2), so each side is √8 × √2 = 4
        // and the area is 16.
        s.Run("Polygon NumSides=4 2,2,0 4,4,0");
        // Typed on the command's line: the nested selection run takes the outline, Enter ends the pick and
        // Enter the picking, the options prompt takes the last Enter.
        s.Run("-Patch " + s.Doc.Objects.Single().Id + " \"\" \"\" \"\"");
        var patch = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().SingleOrDefault();
        Assert.True(patch != null, s.Text);
        // The filled face must be planar, like the outline it fills.
        Assert.True(patch.Faces[0].IsPlanar());
        Assert.Equal(16.0, patch.GetArea(), 3);
      }
    }

    [Fact]
    public void ScriptedFillSrfFillsTheSquareOfFourLines()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 20 by 20 square of lines lies in the XY plane.
        var corners = new[] { new Point3d(0, 0, 0), new Point3d(20, 0, 0), new Point3d(20, 20, 0), new Point3d(0, 20, 0) };
        var ids = Enumerable.Range(0, 4).Select(i => s.Doc.Objects.AddCurve(new LineCurve(corners[i], corners[(i + 1) % 4]))).ToList();
        // The curves and Enter end the picking, Enter accepts the surface.
        Console.SetIn(new System.IO.StringReader(string.Join(" ", ids) + "\n\n\n\n"));
        s.Run("-FillSrf");
        var fill = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().SingleOrDefault();
        Assert.True(fill != null, s.Text);
        var box = fill.GetBoundingBox(false);
        Assert.Equal(20.0, box.Max.X, 3);
        Assert.Equal(0.0, box.Min.Y, 3);
        // Zero thickness shows that the fill stays in the plane of the curves.
        Assert.Equal(0.0, box.Max.Z - box.Min.Z, 3);
      }
    }
  }
}
