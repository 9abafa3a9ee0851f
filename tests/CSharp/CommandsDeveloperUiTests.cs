/*
 * Runs developer commands that open panels, dialogs and forms through a shared command session on
 * the headless platform, then checks the document or UI state each one leaves. Windows are reached
 * through RunShowing, which listens to the platform's Showing event for one command line and
 * passes each window to a callback. Edits and clicks made in that callback happen before the
 * command line returns, so their effects can be asserted right after it. Each test owns its
 * Session through using. State that outlives a test, such as persisted settings, a static conduit
 * or a form left open, is undone in finally blocks or by closing the form.
 */
using System;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using Xunit;

namespace Tests
{
  /// <summary>The developer commands of part 003 that open host panels, dialogs and forms, run from the host's command
  /// registry on the headless platform.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperUiTests
  {
    /// <summary>Runs the line; each window shown meanwhile goes to the handler.</summary>
    static void RunShowing(CommandsTests.Session s, string line, Action<Window> onShown)
    {
      // Only widgets that are Windows reach the callback. The handler comes off the static event
      // in finally, so a failing command cannot leave it attached and feed later tests' windows to
      // this callback.
      EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is Window w) onShown(w); };
      HeadlessPlatform.Showing += answer;
      try { s.Run(line); }
      finally { HeadlessPlatform.Showing -= answer; }
    }

    [Fact]
    public void LayersPanelShowsTheDocumentLayersAndScriptedOptionsShowAndToggleIt()
    {
      using (var s = new CommandsTests.Session())
      {
        // The layer is added before the panel is shown, so the panel's list should contain it.
        s.Doc.Layers.Add("Walls", System.Drawing.Color.Red);
        // Hiding first gives the Show assertion a known starting state, whatever earlier tests
        // left visible.
        s.Run("-TestLayersPanel Hide");
        Assert.False(Panels.IsPanelVisible(LayersPanel.PanelId));
        s.Run("-TestLayersPanel Show");
        Assert.True(Panels.IsPanelVisible(LayersPanel.PanelId));
        // The panel is looked up per document by runtime serial number, and its content is
        // expected to be a ListBox of layer names.
        var panel = Assert.IsType<LayersPanel>(Panels.GetPanel(LayersPanel.PanelId, s.Doc.RuntimeSerialNumber));
        Assert.Contains("Walls", ((ListBox)panel.Content).Items.Select(i => i.Text));
        s.Run("-TestLayersPanel Toggle");
        Assert.False(Panels.IsPanelVisible(LayersPanel.PanelId));

        // The panel list opens the containers dialog.
        string title = null;
        // If no window is shown, title stays null and the assertion reports that instead of
        // throwing.
        RunShowing(s, "TestNewPanelList", w => title = w.Title);
        Assert.Equal("Containers", title);
      }
    }

    [Fact]
    public void MeshDialogOkMakesTheEditedParametersTheDocumentsCustomMeshing()
    {
      using (var s = new CommandsTests.Session())
      {
        RunShowing(s, "TestMeshDialog", w =>
        {
          // Density is set through the page's view model before OK. The asserts below expect it to
          // become GridAmplification, with the style switched to Custom.
          var dialog = Assert.IsType<DetailedMeshPropertiesDialog>(w);
          dialog.Page.ViewModel.Density = 0.75;
          dialog.OkButton.PerformClick();
        });
        Assert.Equal(Rhino.Geometry.MeshingParameterStyle.Custom, s.Doc.MeshingParameterStyle);
        Assert.Equal(0.75, s.Doc.GetCurrentMeshingParameters().GridAmplification);

        // Cancel leaves the document's meshing as it was.
        RunShowing(s, "TestMeshDialog", w =>
        {
          // This run starts from the 0.75 set above, so an unchanged 0.75 shows that Cancel
          // discarded the 0.1.
          var dialog = (DetailedMeshPropertiesDialog)w;
          dialog.Page.ViewModel.Density = 0.1;
          dialog.CancelButton.PerformClick();
        });
        Assert.Equal(0.75, s.Doc.GetCurrentMeshingParameters().GridAmplification);
      }
    }

    [Fact]
    public void FontTestCommandsShowEachStyleInEachSize()
    {
      using (var s = new CommandsTests.Session())
      {
        // Both commands must pass the same checks and differ only in the font type named at the
        // end of the title.
        foreach (var command in new[] { "TestRhinoFonts", "TestRhinoEtoFonts" })
        {
          Label[] labels = null;
          string title = null;
          RunShowing(s, command, w => { title = w.Title; labels = w.Children.OfType<Label>().ToArray(); });
          // The family name, then a label per size (Small, Normal, Large, Huge) and style, each in its font.
          Assert.Equal(4 * 6 + 1, labels.Length);
          // The first label is the family name, so only the 24 style labels must carry a font.
          Assert.All(labels.Skip(1), l => Assert.NotNull(l.Font));
          // 4 * 6 = 24 is the index of the last of 25 labels, which belongs to the largest size,
          // Huge.
          Assert.StartsWith("Huge : ", labels[4 * 6].Text);
          Assert.EndsWith(command == "TestRhinoFonts" ? "System.Drawing.Font" : "Eto.Drawing.Font", title);
        }
      }
    }

    [Fact]
    public void RulerEditsTheTextOfItsWrapViewModel()
    {
      using (var s = new CommandsTests.Session())
      {
        object model = null;
        RunShowing(s, "Ruler", w =>
        {
          // Single requires exactly one text area in the window, and it must wrap.
          var area = w.Children.OfType<TextArea>().Single();
          Assert.True(area.Wrap);
          area.Text = "a long line to wrap";
          // The DataContext is read inside the callback, while the dialog is still shown, from its
          // content cast to Panel.
          model = ((Panel)((Rhino.UI.Forms.CommandDialog)w).Content).DataContext;
        });
        Assert.Equal("a long line to wrap", Assert.IsType<global::Commands.ViewModels.TextWrapViewModel>(model).TextString);
      }
    }

    [Fact]
    public void TabControlFormSwitchesContentWithTheSelectedTab()
    {
      using (var s = new CommandsTests.Session())
      {
        Window form = null;
        // The form stays open after the command returns, so the test closes it at the end.
        RunShowing(s, "TestBaseTabControl", w => form = w);
        Assert.Equal("Tab Control Test", form.Title);
        var strips = form.Children.OfType<Rhino.UI.Internal.TabPanels.Controls.BaseTabControl>().ToArray();
        Assert.Equal(4, strips.Length);
        // Exactly one of the four strips must be docked left, or Single throws.
        var left = strips.Single(t => t.DockLocation == Rhino.UI.Internal.TabPanels.Controls.ControlBarDockLocation.Left);
        // Reads the single label beside the left strip, evaluated again after each click.
        Func<string> shown = () => left.Parent.Children.OfType<Label>().Single().Text;
        Assert.Equal("Properties", shown());
        // Clicking the third button selects tab index 2, which changes the shown label from
        // Properties to Layers.
        left.Children.OfType<Button>().ElementAt(2).PerformClick();
        Assert.Equal(2, left.SelectedItemIndex);
        Assert.Equal("Layers", shown());
        form.Close();
      }
    }

    [Fact]
    public void ViewportTextEditorConduitDrawsTheTextBoxText()
    {
      using (var s = new CommandsTests.Session())
      {
        Window form = null;
        RunShowing(s, "TestViewportTextEditor", w => form = w);
        // The command's conduit is the plug-in's own (internal) one.
        var type = typeof(global::Commands.Commands.PointCommand).Assembly.GetType("Commands.Commands.Developer.ViewportTextEditorConduit");
        var conduit = (Rhino.Display.DisplayConduit)type.GetProperty("Instance", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).GetValue(null);
        try
        {
          Assert.True(conduit.Enabled);
          Assert.Single(form.Children.OfType<Rhino.UI.Controls.ViewportControl>());
          form.Children.OfType<TextBox>().Single().Text = "Edited";
          // GetText holds a delegate. Calling it after the edit shows that the conduit reads the
          // text box's current text.
          Assert.Equal("Edited", ((Func<string>)type.GetProperty("GetText").GetValue(conduit))());
        }
        finally
        {
          // The conduit is static and shared, so it is disabled here, and the form closed, even
          // when an assert fails.
          conduit.Enabled = false;
          form.Close();
        }
      }
    }

    [Fact]
    public void StretchDisplaySlidersStretchTheViewOnALogScaleAndResetRestoresIt()
    {
      using (var s = new CommandsTests.Session())
      {
        // These are application-wide persistent settings, so the keys the command writes are
        // deleted in finally.
        var settings = Rhino.PersistentSettings.RhinoAppSettings;
        try
        {
          s.Run("StretchDisplay");
          var sliders = s.Doc.ViewUserInterface.Find<UserInterfaceSlider>();
          Assert.Equal(2, sliders.Length);
          // Of the two sliders, one is horizontal and the other vertical.
          var horizontal = sliders.Single(x => x.HorizontalOrientation);
          horizontal.Value = 50;
          var va = s.Doc.Views.ActiveView.ActiveViewport.DisplayMode.DisplayAttributes.ViewSpecificAttributes;
          // 100 ^ (50 / 100) with the default largest stretch of 100
          Assert.Equal(10.0, va.HorizontalViewportScale, 9);
          // The vertical slider is untouched, and 100 ^ 0 = 1 leaves that axis unscaled.
          Assert.Equal(1.0, va.VerticalViewportScale, 9);
          // The slider value itself, not the scale, is persisted under the X factor key.
          Assert.Equal(50, settings.GetInteger("StretchDisplay_XFactor", 0));

          // Reset puts the slider back to 0, which gives a scale of 100 ^ 0 = 1.
          s.Doc.ViewUserInterface.Find<UserInterfaceButton>().Single(b => b.Text == "Reset").PerformClick(MouseButton.Left);
          Assert.Equal(0, horizontal.Value);
          Assert.Equal(1.0, s.Doc.Views.ActiveView.ActiveViewport.DisplayMode.DisplayAttributes.ViewSpecificAttributes.HorizontalViewportScale, 9);

          // Run again, the command takes its controls away.
          s.Run("StretchDisplay");
          Assert.Empty(s.Doc.ViewUserInterface);
          // The second run ends as a cancel after removing the controls.
          Assert.Contains("Command StretchDisplay: Cancel", s.Text);
        }
        finally
        {
          // Deleting all three keys lets the next run start from the command's defaults.
          foreach (var key in new[] { "StretchDisplay_XFactor", "StretchDisplay_YFactor", "StretchDisplay_MaxFactor" })
            settings.DeleteItem(key);
        }
      }
    }

    [Fact]
    public void BrepFaceMaterialGivesEvenFacesTheExtraChannelAndTheObjectARenderMaterial()
    {
      using (var s = new CommandsTests.Session())
      {
        // A unit box brep has six faces, indexed 0 to 5.
        var id = s.Doc.Objects.AddBrep(Rhino.Geometry.Brep.CreateFromBox(new Rhino.Geometry.BoundingBox(0, 0, 0, 1, 1, 1)));
        s.Run("TestRHCBrepFaceMaterial " + id);
        var obj = s.Doc.Objects.FindId(id);
        var faces = ((Rhino.Geometry.Brep)obj.Geometry).Faces;
        Assert.Equal(6, faces.Count);
        // Faces at even indices 0, 2 and 4 get material channel 1, and odd faces keep 0.
        Assert.Equal(new[] { 1, 0, 1, 0, 1, 0 }, Enumerable.Range(0, 6).Select(i => faces[i].MaterialChannelIndex));
        Assert.Equal("Magenta PBR material", obj.Attributes.RenderMaterial?.Name);
        // The document ends with two render materials, the magenta one on the object and the green
        // one.
        Assert.Equal(2, s.Doc.RenderMaterials.Count());
        // The base colour of the other one is the diffuse colour of its document material.
        var green = s.Doc.Materials.Single(m => m.Name == "Green PBR material");
        // Compared as ARGB, which means opaque pure green.
        Assert.Equal(System.Drawing.Color.FromArgb(255, 0, 255, 0).ToArgb(), green.DiffuseColor.ToArgb());
      }
    }

    [Fact]
    public void RenderMeshMappingStoresUnweldedCoordinatesAsACustomMappingMesh()
    {
      using (var s = new CommandsTests.Session())
      {
        // The 2 by 2 quad mesh over [0,2] x [0,2] has 9 shared vertices.
        var mesh = Rhino.Geometry.Mesh.CreateFromPlane(Rhino.Geometry.Plane.WorldXY, new Rhino.Geometry.Interval(0, 2), new Rhino.Geometry.Interval(0, 2), 2, 2);
        var id = s.Doc.Objects.AddMesh(mesh);
        var plane = Rhino.Render.TextureMapping.CreatePlaneMapping(Rhino.Geometry.Plane.WorldXY, new Rhino.Geometry.Interval(0, 2), new Rhino.Geometry.Interval(0, 2), new Rhino.Geometry.Interval(-1, 1));
        // The planar mapping on channel 1 spans the same [0,2] range, so each texture coordinate
        // is position / 2. For example, vertex (1, 2) maps to (0.5, 1).
        s.Doc.Objects.FindId(id).SetTextureMapping(1, plane);

        s.Run("TestRenderMeshMapping Unweld=Yes " + id + " \"\"");
        var custom = s.Doc.Objects.FindId(id).GetTextureMapping(1);
        Assert.Equal(Rhino.Render.TextureMappingType.MeshMappingPrimitive, custom.MappingType);
        Assert.True(custom.TryGetMappingMesh(out var mapped));
        // Four quads, each with corners of its own after the unweld at angle 0.
        Assert.Equal(16, mapped.Vertices.Count);
        for (int i = 0; i < mapped.Vertices.Count; i++)
        {
          // After unwelding, every vertex keeps the position / 2 coordinate, checked to 5
          // decimals.
          Assert.Equal(mapped.Vertices[i].X / 2, mapped.TextureCoordinates[i].X, 5);
          Assert.Equal(mapped.Vertices[i].Y / 2, mapped.TextureCoordinates[i].Y, 5);
        }

        // The mapping mesh comes back as an object of its own.
        s.Run("TestRHCTryGetMappingMesh Channel=1 " + id);
        // The mapping mesh is added beside the original, making two objects.
        Assert.Equal(2, s.Doc.Objects.Count());
        s.Run("TestRHCTryGetMappingMesh Channel=3 " + id);
        // Channel 3 has no mapping, so nothing is added and only the message appears.
        Assert.Contains("Object does not have mapping channel 3", s.Text);
      }
    }

    [Fact]
    public void BoldTestFormatsTheWholeTextOfThePickedAnnotation()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddText(Rhino.Geometry.TextEntity.Create("Words", Rhino.Geometry.Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        // Re-reads the object from the table on each call, so every assertion sees the result of
        // the latest run.
        Func<Rhino.DocObjects.Font> font = () => ((Rhino.Geometry.TextEntity)s.Doc.Objects.FindId(id).Geometry).Font;
        s.Run("TestBold FormatType=Bold " + id);
        Assert.True(font().Bold);
        // Italic and underline go through the rich text; State=no clears.
        s.Run("TestBold FormatType=Italic " + id);
        Assert.True(font().Italic && font().Bold);
        // Clearing bold must leave the earlier italic in place.
        s.Run("TestBold FormatType=Bold State=no " + id);
        Assert.False(font().Bold);
        Assert.True(font().Italic);
        s.Run("TestBold State=yes FormatType=Underlined " + id);
        Assert.True(font().Underlined);
        // After the font option, "Courier" is taken as the family name, as the next assertion
        // expects.
        s.Run("TestBold FormatType=Font_Arial Courier " + id);
        Assert.Equal("Courier", font().FamilyName);
        // None of the formatting runs may change the plain text.
        Assert.Equal("Words", ((Rhino.Geometry.TextEntity)s.Doc.Objects.FindId(id).Geometry).PlainText);
      }
    }
  }
}
