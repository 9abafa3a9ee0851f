/*
 * Runs plug-in commands end to end in a test session. Each test builds geometry in the session's
 * document, types a command line through Run, and answers whatever dialog or form the headless Eto
 * platform raises from a Showing handler. That handler sets view-model values by reflection and
 * presses OK, and it is attached just before Run and detached in finally so that a later test
 * never receives it. Commands that read further prompts as typed lines get them from
 * Console.SetIn. Assertions then read back document objects, their user data or the view models,
 * while finally blocks restore settings, close panels and delete temporary files.
 */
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
    /// <summary>
    /// The unit box is centred on the origin in X and Y, so a copy at the line's start has its
    /// centre at x = 0. With Count=5 on the 40-unit line, the sorted centres must therefore run
    /// from x = 0 to x = 40.
    /// </summary>
    [Fact]
    public void ArrayCrvPlacesTheTypedCountOfCopiesAlongTheCurve()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), new Interval(0, 1)).ToBrep());
        var path = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(40, 0, 0));
        s.Run("-ArrayCrv " + box + " \"\" \"\" " + path + " Count=5 \"\"");
        // Anything other than the original box and path is counted as a copy, so the count holds
        // only while the session starts with an empty document.
        var copies = s.Doc.Objects.Where(o => o.Id != box && o.Id != path).ToList();
        Assert.Equal(5, copies.Count);
        // Centres are rounded and sorted so that only the two ends are checked, each to three
        // decimals; the three middle copies are counted but their places are not checked.
        var xs = copies.Select(o => Math.Round(o.Geometry.GetBoundingBox(true).Center.X, 6)).OrderBy(x => x).ToArray();
        Assert.Equal(0.0, xs.First(), 3);
        Assert.Equal(40.0, xs.Last(), 3);
      }
    }

    /// <summary>
    /// Here the dialog sets the count. Three copies on the 30-unit line along Y sit 30 / (3 - 1) =
    /// 15 apart, which gives centres at 0, 15 and 30.
    /// </summary>
    [Fact]
    public void ArrayCrvDialogViewModelSetsTheCountThatOkCommits()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), new Interval(0, 1)).ToBrep());
        var path = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(0, 30, 0));
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          // Any other widget the platform shows passes through untouched.
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // GetField with only a name looks up public members, so the dialog's ViewModel field
          // must be public for this reflection to reach it.
          var vm = (global::Commands.Commands.ArrayCurveAdvanced.ArrayCurveAdvancedViewModel)dialog.GetType().GetField("ViewModel").GetValue(dialog);
          vm.ObjectCount = 3;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        // Detaching in finally keeps the handler from answering dialogs in later tests, even when
        // Run throws.
        try { s.Run("ArrayCrv " + box + " \"\" \"\" " + path); }
        finally { HeadlessPlatform.Showing -= answer; }
        var ys = s.Doc.Objects.Where(o => o.Id != box && o.Id != path).Select(o => Math.Round(o.Geometry.GetBoundingBox(true).Center.Y, 3)).OrderBy(y => y).ToArray();
        // Y centres are rounded to three decimals so that the array compares exactly against 0, 15
        // and 30.
        Assert.Equal(new[] { 0.0, 15.0, 30.0 }, ys);
      }
    }

    /// <summary>
    /// A scripted run first makes three copies, and the bare ArrayCrv run then gets only the
    /// selection. Pressing OK in a mode that places nothing must leave those earlier copies
    /// visible.
    /// </summary>
    [Fact]
    public void ArrayCrvEditCommittedWithNoCopiesShowsTheArrayAgain()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = s.Doc.Objects.AddBrep(new Box(Plane.WorldXY, new Interval(-0.5, 0.5), new Interval(-0.5, 0.5), new Interval(0, 1)).ToBrep());
        var path = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(40, 0, 0));
        s.Run("-ArrayCrv " + box + " \"\" \"\" " + path + " Count=3 \"\"");
        var copies = s.Doc.Objects.Where(o => o.Id != box && o.Id != path).ToList();
        // This is checked before selecting, so a failure here points at the scripted run rather
        // than at the edit.
        Assert.Equal(3, copies.Count);
        // The later run passes no ids, so this selection of the three copies is the only input it
        // has.
        s.Doc.Objects.Select(copies.Select(c => c.Id));
        // Block mode with no block picked leaves nothing to place.
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var vm = (global::Commands.Commands.ArrayCurveAdvanced.ArrayCurveAdvancedViewModel)dialog.GetType().GetField("ViewModel").GetValue(dialog);
          // Only the mode changes; nothing else on the view model is set before OK.
          vm.ModeSelectedIndex = 1;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("ArrayCrv"); }
        finally { HeadlessPlatform.Showing -= answer; }
        // Each copy is looked up again by id. FindId must still return it and IsHidden must be
        // false, so copies that were hidden fail here.
        Assert.All(copies, c => Assert.False(s.Doc.Objects.FindId(c.Id).IsHidden));
      }
    }

    /// <summary>
    /// The command line picks Analysis, then STL, and an empty item ends the prompt. The dialog
    /// shown should hold the settings page for the last pick.
    /// </summary>
    [Fact]
    public void NewEtoMeshDialogOpensTheMeshPageOfTheLastPickedStyle()
    {
      using (var s = new CommandsTests.Session())
      {
        Rhino.UI.Internal.MeshingUI.MeshSettingsPage shown = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // The as cast leaves shown null when the dialog content is of another type, which the
          // NotNull check catches.
          shown = dialog.Content as Rhino.UI.Internal.MeshingUI.MeshSettingsPage;
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("TestNewEtoMeshStylesDialog Analysis STL \"\""); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.NotNull(shown);
        // STL keeps the parameters the Analysis pick left.
        Assert.Equal(Rhino.UI.Internal.MeshingUI.PageStyle.STL, shown.ViewModel.PageStyle);
        // Equality with the document's analysis parameters shows that the STL page was given the
        // values the earlier Analysis pick set.
        Assert.Equal(s.Doc.GetAnalysisMeshingParameters(), shown.ViewModel.MeshingParameters);
      }
    }

    /// <summary>
    /// Reads a public or non-public instance property by name, so the tests can reach members of
    /// internal types. GetProperty returns null for an unknown name, which makes this throw a
    /// NullReferenceException.
    /// </summary>
    static object Property(object o, string name)
    {
      return o.GetType().GetProperty(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).GetValue(o);
    }

    /// <summary>Four lines around a square of the given side; their ids are typed at the constraint pick.</summary>
    static string SquareOfLines(CommandsTests.Session s, double side)
    {
      // Corners run counterclockwise around the square, starting at the origin.
      var corners = new[] { new Point3d(0, 0, 0), new Point3d(side, 0, 0), new Point3d(side, side, 0), new Point3d(0, side, 0) };
      // The index (i + 1) % 4 wraps the last side: for i = 3 it joins (0, side) back to (0, 0).
      // The four ids are joined with spaces so they can be typed as one answer.
      return string.Join(" ", Enumerable.Range(0, 4).Select(i => s.Doc.Objects.AddCurve(new LineCurve(corners[i], corners[(i + 1) % 4]))));
    }

    /// <summary>Waits for the preview patch the view model builds after its settings change.</summary>
    static void WaitForPatch(object vm)
    {
      // The view model builds it on the user-interface thread, which runs the queued work while it waits.
      for (int i = 0; i < 200 && Property(vm, "Patch") == null; i++) { System.Threading.Thread.Sleep(50); Rhino.RhinoApp.Wait(); }
      // At most 200 tries of 50 ms each, about ten seconds, pass before this fails.
      Assert.NotNull(Property(vm, "Patch"));
    }

    /// <summary>
    /// Four lines around a 10-unit square are typed at the curve pick. The test then sets SpansU
    /// through the form's view model, waits for the preview and presses OK. The added surface must
    /// record SpansU = 4 in its user data.
    /// </summary>
    [Fact]
    public void FillSrfDialogTakesTheSpansItsViewModelSetsAndOkAddsTheSurface()
    {
      using (var s = new CommandsTests.Session())
      {
        // The curve ids, followed by three empty lines, answer the prompts the command reads from
        // standard input.
        Console.SetIn(new System.IO.StringReader(SquareOfLines(s, 10) + "\n\n\n"));
        // The modeless form opens as it is made (its visibility follows the view model) and stays
        // open, hidden while the curves are picked, when the command ends.
        Form form = null;
        // The form's type is matched by name, since the test does not reference that type.
        EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is Form f && f.GetType().Name == "FillSrfDialog") form = f; };
        HeadlessPlatform.Showing += answer;
        try { s.Run("FillSrf"); }
        finally { HeadlessPlatform.Showing -= answer; }
        // s.Text is the failure message, so the command-line output shows up when the form was not
        // found or is hidden.
        Assert.True(form != null && form.Visible, s.Text);
        var vm = form.DataContext;
        // The non-public GetObjectCount should count the four picked lines.
        Assert.Equal(4, vm.GetType().GetMethod("GetObjectCount", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(vm, null));
        // Changing SpansU starts a new preview build, so the wait below is needed before OK has a
        // patch to add.
        vm.GetType().GetProperty("SpansU").SetValue(vm, 4);
        WaitForPatch(vm);
        form.Children.OfType<Button>().Single(b => b.Text == "OK").PerformClick();
        // OK hides the form rather than leaving it shown.
        Assert.False(form.Visible);
        var fill = s.Doc.Objects.Single(o => o.Geometry is Brep);
        // The added brep carries a FillSrfModel in its attribute user data; Single fails if there
        // is none or more than one.
        var model = fill.Attributes.UserData.Cast<object>().Single(u => u.GetType().Name == "FillSrfModel");
        Assert.Equal(4, Property(model, "SpansU"));
        // The surface fills the 10-unit square, so its bounding box reaches y = 10.
        Assert.Equal(10.0, fill.Geometry.GetBoundingBox(true).Max.Y, 3);
      }
    }

    /// <summary>
    /// The Patch form may show before its constraints are picked. The handler acts only once
    /// HasConstraints is true, then counts the constraints, waits for the preview and presses OK.
    /// </summary>
    [Fact]
    public void PatchDialogOkAddsThePatchOfThePickedCurves()
    {
      using (var s = new CommandsTests.Session())
      {
        Console.SetIn(new System.IO.StringReader(SquareOfLines(s, 6) + "\n\n\n"));
        // This stays at -1 if the handler never acts, so the check below fails and reports the
        // command text.
        int constraints = -1;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Form form) || form.GetType().Name != "PatchDialog" || !(bool)Property(form.DataContext, "HasConstraints")) return;
          var vm = form.DataContext;
          // Constraints is known only as an enumerable, so its items are counted after a cast to
          // object.
          constraints = ((System.Collections.IEnumerable)Property(vm, "Constraints")).Cast<object>().Count();
          WaitForPatch(vm);
          form.Children.OfType<Button>().Single(b => b.Text == "OK").PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("Patch"); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.True(constraints == 4, s.Text);
        var patch = s.Doc.Objects.Single(o => o.Geometry is Brep);
        Assert.Contains(patch.Attributes.UserData.Cast<object>(), u => u.GetType().Name == "PatchModel");
        // The square's side is 6, so the patch's bounding box reaches x = 6.
        Assert.Equal(6.0, patch.Geometry.GetBoundingBox(true).Max.X, 3);
      }
    }

    /// <summary>
    /// Writes a property with the same public or non-public lookup as Property.
    /// </summary>
    static void SetProperty(object o, string name, object value)
    {
      o.GetType().GetProperty(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).SetValue(o, value);
    }

    /// <summary>
    /// The dialog is built here, filled from the Showing handler and confirmed. The view model's
    /// text is then parsed into a new view model, which must give back the same frame and the same
    /// text.
    /// </summary>
    [Fact]
    public void GeometricToleranceDialogTextParsesBackAsTheEditCommandReadsIt()
    {
      using (var s = new CommandsTests.Session())
      {
        // The symbol font is not installed here, so the commands stop before their dialog: the
        // dialog and its view model are opened as GeometricTolerance opens them.
        var asm = typeof(global::Commands.Commands.PointCommand).Assembly;
        // The symbol enums are nested types of this class and are found by name, so the internal
        // types need not be referenced.
        var symbols = asm.GetType("Commands.Commands.GeometricTolerance.GeometricTolerance");
        // Turns an enum member name into its boxed value within the named nested enum.
        object Symbol(string type, string name) => Enum.Parse(symbols.GetNestedType(type), name);
        var vmType = asm.GetType("Commands.Commands.GeometricTolerance.GeometricToleranceViewModel");
        // The second argument lets Activator use a non-public parameterless constructor.
        var vm = Activator.CreateInstance(vmType, true);
        var dialog = (Rhino.UI.Forms.CommandDialog)Activator.CreateInstance(asm.GetType("Commands.Commands.GeometricTolerance.GeometricToleranceDialog"), new[] { vm });
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          // Only this dialog instance is answered, compared by reference.
          if (e.Widget != dialog) return;
          var frame = Property(vm, "PrimaryControlFrame");
          // These steps fill the primary frame: a Position characteristic, the diameter symbol, a
          // 0.05 tolerance at maximum material condition, and datums A then B.
          SetProperty(Property(frame, "Characteristic"), "Symbol", Symbol("CharacteristicSymbol", "Position"));
          var tolerance = Property(frame, "PrimaryTolerance");
          SetProperty(tolerance, "Diameter", Symbol("DiameterSymbol", "Diameter"));
          SetProperty(tolerance, "Tolerance", "0.05");
          SetProperty(tolerance, "Condition", Symbol("ConditionSymbol", "MaximumMaterialCondition"));
          SetProperty(Property(frame, "PrimaryDatum"), "Reference", "A");
          SetProperty(Property(frame, "SecondaryDatum"), "Reference", "B");
          dialog.OkButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        // ShowModal returns the result the dialog closes with, and OK is expected to give Success.
        try { Assert.Equal(Rhino.Commands.Result.Success, dialog.ShowModal(Rhino.UI.RhinoEtoApp.MainWindow)); }
        finally { HeadlessPlatform.Showing -= answer; }
        var text = vm.ToString();
        Assert.False(string.IsNullOrEmpty(text));
        // GeometricToleranceEdit reads the frame back from the text of the tolerance it edits.
        var edit = Activator.CreateInstance(vmType, true);
        // TryParsePlainText runs on a fresh view model, so nothing set on the first one carries
        // over.
        Assert.True((bool)vmType.GetMethod("TryParsePlainText").Invoke(edit, new object[] { text }));
        var parsed = Property(edit, "PrimaryControlFrame");
        Assert.Equal(Symbol("CharacteristicSymbol", "Position"), Property(Property(parsed, "Characteristic"), "Symbol"));
        Assert.Equal("0.05", Property(Property(parsed, "PrimaryTolerance"), "Tolerance"));
        Assert.Equal(Symbol("ConditionSymbol", "MaximumMaterialCondition"), Property(Property(parsed, "PrimaryTolerance"), "Condition"));
        Assert.Equal("B", Property(Property(parsed, "SecondaryDatum"), "Reference"));
        // Only the primary frame was filled, so the parsed secondary frame must be empty.
        Assert.True((bool)Property(Property(edit, "SecondaryControlFrame"), "IsEmpty"));
        // The parsed frame, written out again, must match the original text exactly.
        Assert.Equal(text, edit.ToString());
      }
    }

    /// <summary>
    /// A 10 by 10 floor at z = 0 and a rail along x = 5 at z = 1 are filleted with radius 2. The
    /// checks follow the ball that rests on the floor and touches the rail.
    /// </summary>
    [Fact]
    public void FilletSrfCrvRollsTheBallBetweenTheFloorAndTheCurveAboveIt()
    {
      using (var s = new CommandsTests.Session())
      {
        var floor = Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), 0.001);
        // The names let the command line pick each object by typing its name.
        s.Doc.Objects.AddBrep(floor, new ObjectAttributes { Name = "floor" });
        s.Doc.Objects.AddCurve(new LineCurve(new Point3d(5, 0, 1), new Point3d(5, 10, 1)), new ObjectAttributes { Name = "rail" });
        // The radius, the surface, the curve and Enter to end its pick; the empty item accepts the dialog.
        s.Run("FilletSrfCrv 2 floor rail \"\" \"\"");
        var breps = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().ToList();
        // Expects the trimmed floor plus the fillet surface and nothing else.
        Assert.True(breps.Count == 2, s.Text);
        // The fillet is the brep that has a vertex above the floor; its vertices are kept for the
        // checks below.
        var fillet = breps.Single(b => b.DuplicateVertices().Any(p => p.Z > 1e-6)).DuplicateVertices();
        // The ball of radius 2 rests on the floor (its centre 2 up) and touches the curve (1 up).
        double cx = fillet.First(p => Math.Abs(p.Z) < 1e-6).X;
        // The centre is at z = 2 and the rail at z = 1, so (cx - 5)² + 1² = 2², which gives |cx -
        // 5| = √3 ≈ 1.732.
        Assert.Equal(Math.Sqrt(3), Math.Abs(cx - 5), 6);
        // Every fillet vertex lies at distance 2 from the centre line through (cx, y, 2).
        Assert.All(fillet, p => Assert.Equal(2, new Point3d(cx, p.Y, 2).DistanceTo(p), 6));
        // At least one fillet vertex sits on the rail itself.
        Assert.Contains(fillet, p => p.DistanceTo(new Point3d(5, p.Y, 1)) < 1e-6);
        // The floor is trimmed back to where the fillet touches it.
        var trimmed = breps.Single(b => b.DuplicateVertices().All(p => Math.Abs(p.Z) < 1e-9)).GetBoundingBox(true);
        // Either side of the rail is accepted: the trimmed floor's box must end at cx on its
        // minimum or its maximum X.
        Assert.True(Math.Abs(trimmed.Min.X - cx) < 1e-6 || Math.Abs(trimmed.Max.X - cx) < 1e-6);
      }
    }

    [Fact]
    public void PointDeviationPanelStartsTheCommandAgainWithTheIgnoreDistanceItsViewModelHolds()
    {
      using (var s = new CommandsTests.Session())
      {
        var loop = new Polyline(new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), new Point3d(0, 0, 0) });
        var brep = s.Doc.Objects.AddBrep(Brep.CreatePlanarBreps(loop.ToPolylineCurve(), 0.001)[0]);
        // The points sit 0.05, 0.3 and 50 above the 10-unit square.
        var points = string.Join(" ", new[] { new Point3d(5, 5, 0.05), new Point3d(2, 2, 0.3), new Point3d(5, 5, 50) }.Select(p => s.Doc.Objects.AddPoint(p)));
        // The document's view model, which the command and its panel share; its settings are the command's.
        var vm = typeof(global::Commands.Commands.PointCommand).Assembly.GetType("Commands.Commands.PointDeviationCommand.PointDeviationViewModel")
          .GetMethod("FromDocument", new[] { typeof(Rhino.RhinoDoc) }).Invoke(null, new object[] { s.Doc });
        // The shared view model outlives this test, so its ignore distance is saved here and put
        // back in finally.
        var ignore = (string)Property(vm, "IgnoreDistanceText");
        var panelId = global::Commands.Commands.PointDeviationCommand.PointDeviationPanel.PanelId;
        try
        {
          // With 0.1, only the point at 0.05 lies within the ignore distance, hence the count of 1
          // below.
          SetProperty(vm, "IgnoreDistanceText", "0.1");
          s.Run("PointDeviation " + points + " \"\" " + brep + " \"\"");
          Assert.True(Rhino.UI.Panels.IsPanelVisible(panelId), s.Text);
          var panel = global::Commands.Commands.PointDeviationCommand.PointDeviationPanel.FromDocument(s.Doc.RuntimeSerialNumber);
          // The panel and the command must hold the very same view-model object.
          Assert.Same(vm, panel.DataContext);
          Assert.Equal("1", Property(vm, "PointCountString"));
          // A larger ignore distance typed in the panel, then Start runs the command again.
          SetProperty(vm, "IgnoreDistanceText", "5");
          // Start runs the command again, which reads the points, Enter, the brep and Enter from
          // standard input.
          Console.SetIn(new System.IO.StringReader(points + "\n\n" + brep + "\n\n"));
          panel.OnStartAnalysis();
          // With 5, the points at 0.05 and 0.3 count, while the one at 50 stays out.
          Assert.Equal("2", Property(vm, "PointCountString"));
          // The mean of 0.05 and 0.3 is 0.175. The string is parsed with the invariant culture,
          // which expects a dot as the decimal separator.
          Assert.Equal(0.175, double.Parse((string)Property(vm, "MeanDistanceString"), System.Globalization.CultureInfo.InvariantCulture), 6);
          panel.OnStopAnalysis();
        }
        finally
        {
          SetProperty(vm, "IgnoreDistanceText", ignore);
          // The panel is closed so that the next test starts without it shown.
          Rhino.UI.Panels.ClosePanel(panelId);
        }
      }
    }

    /// <summary>
    /// A linked rui file with one macro is edited through the macro browser when the old toolbars
    /// are in use. With the new toolbars, the same command shows the RUI explorer instead.
    /// </summary>
    [Fact]
    public void MacrosEditsAMacroInTheBrowserOrOpensTheRuiExplorerForTheNewToolbars()
    {
      using (var s = new CommandsTests.Session())
      {
        // A folder with a fresh GUID name keeps this rui file apart from other runs.
        var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "macros-" + Guid.NewGuid().ToString("N"));
        System.IO.Directory.CreateDirectory(folder);
        var path = System.IO.Path.Combine(folder, "Macros.rui");
        Guid id = Guid.NewGuid(), circle = Guid.NewGuid();
        // A minimal rui file holds one macro whose script is _Circle; the generated ids let the
        // handler find that macro.
        System.IO.File.WriteAllText(path, "<rui id=\"" + id + "\" alias=\"Macros\"><name>Macros</name><macros><macro id=\"" + circle + "\"><script>_Circle</script></macro></macros></rui>");
        // The object that linking returns is the one checked after the edit.
        var file = Rhino.UI.Internal.TabPanels.ToolBarFileController.LinkToFile(path);
        // The current toolbar setting is saved so that finally can restore it.
        bool newToolbars = Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars;
        Type shown = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          // Every widget shown is recorded by type, so after each run shown holds the last one.
          shown = e.Widget.GetType();
          if (e.Widget is Rhino.UI.Internal.TabPanels.Controls.MacroBrowser browser)
          {
            // FindIndex gives -1 when no macro matches both ids.
            browser.List.SelectedIndex = browser.Macros.FindIndex(m => m.FileId == id && m.Id == circle);
            browser.Script.Text = "_Circle _Pause";
            browser.OkButton.PerformClick();
          }
        };
        HeadlessPlatform.Showing += answer;
        try
        {
          Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars = false;
          s.Run("Macros");
          Assert.Equal(typeof(Rhino.UI.Internal.TabPanels.Controls.MacroBrowser), shown);
          // The browser's OK is expected to write the edited script into the linked file's macro.
          Assert.Equal("_Circle _Pause", file.Macros.Single(m => m.Id == circle).Script);
          Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars = true;
          s.Run("Macros");
          Assert.Equal(typeof(Rhino.UI.Internal.TabPanelDialogs.RuiExplorer.RuiExplorerDialog), shown);
        }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          Rhino.UI.Internal.TabPanels.ToolbarSettings.UseNewToolbars = newToolbars;
          // The linked file is dropped from the global cache before its folder is deleted.
          Rhino.UI.Internal.TabPanels.IO.RuiCache.GlobalInstance.TryRemoveRuiFile(file, false);
          System.IO.Directory.Delete(folder, true);
        }
      }
    }

    [Fact]
    public void AuditWindowShowsTheOverviewLogAndNavigatorOfTheFile()
    {
      using (var s = new CommandsTests.Session())
      {
        var line = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        // The document, holding just the line, is written to a unique temporary 3dm file for the
        // audit to read.
        var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "audit-" + Guid.NewGuid().ToString("N") + ".3dm");
        Assert.True(s.Doc.WriteFile(path, new Rhino.FileIO.FileWriteOptions()));
        global::Commands.Commands.Audit3dmFile.MainInterface window = null;
        // The progress dialog closes itself when the audit has read the file; then the window shows.
        EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is global::Commands.Commands.Audit3dmFile.MainInterface main) window = main; };
        HeadlessPlatform.Showing += answer;
        // The path is quoted so that it is taken as a single answer.
        try { s.Run("Audit3dmFile \"" + path + "\""); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.True(window != null, s.Text);
        try
        {
          // The overview's log holds the text audit of the file, chunk by chunk, once its own task ends.
          for (int i = 0; i < 200 && !window.FileOverviewPanel.LegacyLogControl.IsLogReady; i++) System.Threading.Thread.Sleep(50);
          // The wait gives up after about ten seconds without failing, so a log that is still not
          // ready shows up in the checks below.
          var log = window.FileOverviewPanel.LegacyLogArea.Text;
          Assert.Contains("TCODE_OBJECT_RECORD", log);
          // The line's id, as text, must appear in the log.
          Assert.Contains(line.ToString(), log);
          // The navigator lists the file's tables, the object table holding the line.
          var tree = (TreeGridView)window.FileNavigatorView.FileNavigatorTreeGridView.FileNavTree;
          // The root item's children are the tables, and at least one of them must have items of
          // its own.
          var items = ((TreeGridItem)tree.DataStore).Children.Cast<TreeGridItem>().ToList();
          Assert.NotEmpty(items);
          Assert.Contains(items, i => i.Children.Cast<object>().Any());
        }
        finally
        {
          // The window is closed and the temporary file deleted even when a check fails.
          window.Close();
          System.IO.File.Delete(path);
        }
      }
    }

    /// <summary>
    /// The block definition holds a text with one attribute field. Insert shows its options dialog
    /// and the attributes panel, and the value typed there must end up as a user string on the new
    /// instance.
    /// </summary>
    [Fact]
    public void InsertAsksTheBlockAttributesInTheirPanelAndTheInstanceKeepsThem()
    {
      using (var s = new CommandsTests.Session())
      {
        // The text holds a block attribute field with key Part, prompt Part number and default
        // P-1.
        var tag = new TextEntity { Plane = Plane.WorldXY, PlainText = "%<BlockAttributeText(\"Part\",\"Part number\",\"P-1\")>%" };
        s.Doc.InstanceDefinitions.Add("Tagged", "", Point3d.Origin, new GeometryBase[] { tag, new Point(Point3d.Origin) });
        string shownDefault = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // The handler serves two dialogs and tells them apart by the type name of their content.
          if (dialog.Content?.GetType().Name == "BlockAttributesPanel")
          {
            // One row a key, showing the field's default; the typed value goes back to the insert.
            var row = ((System.Collections.IList)Property(dialog.Content, "Values")).Cast<object>().Single();
            shownDefault = (string)Property(row, "Value");
            SetProperty(row, "Value", "P-7");
          }
          else
          {
            // Inserted as a block at the origin (the insert keeps its choices for the next run).
            var insertAs = dialog.DataContext.GetType().GetProperty("InsertAs");
            insertAs.SetValue(dialog.DataContext, Enum.Parse(insertAs.PropertyType, "Block"));
            // PromptInsertionPoint is turned off so the insert is placed without a point prompt.
            SetProperty(dialog.DataContext, "PromptInsertionPoint", false);
          }
          dialog.OkButton.PerformClick();
        };
        // The Insert settings are read before the run so that a stored InsertAs can be put back. A
        // value of -1 marks that none was stored, and then nothing is written back.
        var settings = global::Commands.CommandsPlugIn.Instance.Settings.AddChild("Insert");
        int kept = settings.GetInteger("InsertAs", -1);
        HeadlessPlatform.Showing += answer;
        try { s.Run("Insert"); }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          if (kept >= 0) settings.SetInteger("InsertAs", kept);
        }
        Assert.Equal("P-1", shownDefault);
        // The document holds only the instance; the definition's text and point are not added as
        // objects of their own.
        var instance = Assert.IsType<InstanceObject>(Assert.Single(s.Doc.Objects));
        // The typed value is stored on the instance as the user string under the field's key.
        Assert.Equal("P-7", instance.Attributes.GetUserString("Part"));
      }
    }

    /// <summary>
    /// Two layouts are listed and Plan is unchecked, so the written file must hold Elevation alone.
    /// </summary>
    [Fact]
    public void ExportLayoutDialogWritesOnlyTheLayoutsLeftChecked()
    {
      using (var s = new CommandsTests.Session())
      {
        // Plan is added first and Elevation second, which is the order the dialog is expected to
        // list them in.
        s.Doc.Views.AddPageView("Plan", 420, 297);
        s.Doc.Views.AddPageView("Elevation", 297, 210);
        var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "layouts-" + Guid.NewGuid().ToString("N") + ".3dm");
        string[] listed = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (e.Widget is Rhino.UI.Forms.CommandDialog dialog)
          {
            // Every layout starts checked; the view model's rows drive what OK exports.
            var rows = ((System.Collections.IEnumerable)Property(dialog.DataContext, "LayoutCollection")).Cast<object>().ToList();
            listed = rows.Select(r => (string)Property(r, "LayoutName")).ToArray();
            // Only Plan is unchecked, and DefaultButton confirms the dialog.
            SetProperty(rows.Single(r => (string)Property(r, "LayoutName") == "Plan"), "Checked", false);
            dialog.DefaultButton.PerformClick();
          }
          else if (e.Widget is SaveFileDialog save)
          {
            // The save dialog is answered with the temporary path and an Ok result instead of
            // being shown.
            save.FileName = path;
            e.Result = DialogResult.Ok;
          }
        };
        HeadlessPlatform.Showing += answer;
        try
        {
          s.Run("ExportLayout");
          Assert.Equal(new[] { "Plan", "Elevation" }, listed);
          Assert.Contains("Command ExportLayout: Success", s.Text);
          // Reading the written file back must give Elevation as its only page view.
          Assert.Equal(new[] { "Elevation" }, Rhino.FileIO.File3dm.Read(path).AllPageViews.Select(v => v.Name));
        }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          // File.Delete does not throw when the file was never written.
          System.IO.File.Delete(path);
        }
      }
    }
  }
}
