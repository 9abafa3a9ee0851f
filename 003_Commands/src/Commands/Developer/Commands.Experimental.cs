/*
 * Experimental developer commands for Rhino, each run on its own from the command line, plus two
 * helpers. Most commands build a value, then either write it to the document or log it, or loop on
 * a GetOption prompt and store each pick as it happens. The two splash commands use one plug-in
 * Guid, so they read and write the same persistent settings store. ToggleHUDCommand keeps static
 * state across runs: the first run creates a conduit and subscribes to events, and the next run
 * disables it and unsubscribes. FormStyler makes an Eto control translucent by probing its native
 * control's properties through reflection.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.ViewModels;
using Command = Rhino.Commands.Command;
using CommandLineOption = Rhino.Input.Custom.CommandLineOption;

namespace Commands.Commands.Developer
{
  internal class ViewportTextEditorConduit : DisplayConduit
  {
    /// <summary>
    /// Created on the first read of Instance and reused after that.
    /// </summary>
    static ViewportTextEditorConduit _instance;

    internal static ViewportTextEditorConduit Instance {
      get
      {
        return _instance ?? (_instance = new ViewportTextEditorConduit());
      }
    }

    /// <summary>
    /// The main string for editing
    /// </summary>
    public string Text { get; set; }

    /// <summary>
    /// Supplies the text drawn in the viewport
    /// </summary>
    public Func<string> GetText { get; set; }

    /// <summary>
    /// Draws whatever the GetText delegate returns, not the Text property.
    /// </summary>
    protected override void DrawForeground(DrawEventArgs e)
    {
      Rectangle r = e.Viewport.Bounds;
      // Anchors 100 px left of the right edge and 30 px above the bottom, so bounds ending at
      // (800, 600) place the text at (700, 570).
      Point2d p = new Point2d(r.Right - 100, r.Bottom - 30);
      e.Display.Draw2dText(GetText(), Color.Black, p, false);
    }
  }

  /// <summary>
  /// Command to test the new Font Dialog in Eto (works)
  /// Interesting note If you call showModal multiple times, the FontChange event handler gets called multiple times
  /// </summary>
  [CommandStyle(Style.ScriptRunner)]
  public class TestFontDialogCommand : Command
  {
    /// <summary>
    /// Reassigned on every run, and the FontChanged lambda reads this static field, so it always
    /// logs from the most recent dialog.
    /// </summary>
    static FontDialog fd;
    public override string EnglishName => "TestFontDialogAc";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      fd = new FontDialog();
      fd.FontChanged += (s, e) => {
        RhinoApp.WriteLine($"fam:{fd.Font.FamilyName}, face:{fd.Font.Typeface.Name}, sz:{fd.Font.Size}");

      };
      // On macOS the dialog result is ignored and the font is reported only through FontChanged.
      if (HostUtils.RunningOnOSX)
        fd.ShowDialog(null);
      else
      {
        DialogResult dr = fd.ShowDialog(null);
        // Logs the dialog as accepted when the result is either Ok or Yes.
        RhinoApp.WriteLine( $"ok:{dr == DialogResult.Ok || dr == DialogResult.Yes}, fam:{fd.Font.FamilyName}, fac:{fd.Font.Typeface.Name}, sz:{fd.Font.Size}");
      }

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class FindReplaceTestAcCommand : Command
  {
    public override string EnglishName => "TestFindReplaceAc";

    /// <summary>
    /// Working state for the find and select helpers, which RunCommand resets on each run.
    /// </summary>
    string text;
    string selection;
    int position;

    /// <summary>
    /// Returns the start index of every match of st in text, or an empty list for a null or empty
    /// pattern.
    /// </summary>
    IList<int> findInAll(string st, bool mc = false, bool mw = false, bool highlight =false)
    {
      if (string.IsNullOrEmpty(st))
        return new List<int>();

      // st is used as a regular expression, so "." matches any character except a newline. In the
      // sample text, "rs." matches only the two "rs.AddCircle" calls, at indices 31 and 58,
      // because the "rs" at index 28 is followed by a newline.
      MatchCollection matches = Regex.Matches(text, st);
      return matches.Cast<Match>().Select(m => m.Index).ToList();
    }

    void selectRange(int start, int length )
    {
      // Substring throws when start + length runs past the end of text. The caret moves to the end
      // of the selection, so selectRange(31, 12) selects "rs.AddCircle" and sets position to 43.
      selection = text.Substring(start, length );
      position = start + length;
      // Shows the full text as the body, with the selection details in the caption.
      MessageBox.Show(text, $"selection:{selection}, start:{start}, len:{length}, pos:{position}", MessageBoxType.Information);
    }

    /// <summary>
    /// Returns the caret index last set by selectRange, or 0 after a reset.
    /// </summary>
    int caretPosition()
    {
      return position;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {


      // Three-line sample script. The first line is 31 characters including its newline, and the
      // second is 27, so the lines start at 0, 31 and 58.
      text = "import rhinoscriptsyntax as rs\nrs.AddCircle((0,0,0), 3.0)\nrs.AddCircle((10,10,10), 3.0)";
      selection = "";
      position = 0;


      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class DimTestAcCommand : Command
  {
    public override string EnglishName => "TestRndAc";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Point3d pt0 = new Point3d(1, 1, 0);
      Point3d pt1 = new Point3d(110, 120, 0);
      Line b0 = new Line(pt0, pt1);
      // Adds the line being dimensioned between pt0 and pt1.
      doc.Objects.AddLine(b0);


      // Create dim line pt
      Point3d pt2 = new Point3d((pt1.X + pt0.X) / 2, (pt1.Y + pt0.Y) / 2, 0);

      // Create a Plane
      Plane plane = new Plane();
      // With the plane's origin at pt0, pt0 maps to (0, 0) in plane space.
      plane.Origin = pt0;
      Vector3d xAx = new Vector3d(110, 120, 0);
      // World Z crossed with the X axis gives (-120, 110, 0), perpendicular to X within the XY
      // plane.
      Vector3d yAx = Vector3d.CrossProduct(Vector3d.ZAxis, xAx);

      // Both axes are unitized after the cross product so the plane has an orthonormal frame.
      // |(110, 120)| is about 162.8.
      xAx.Unitize();
      yAx.Unitize();
      plane.XAxis = xAx;
      plane.YAxis = yAx;
      // World Z stays the normal because both axes lie in the XY plane.
      plane.ZAxis = Vector3d.ZAxis;

      // Create 2D points
      plane.RemapToPlaneSpace(pt0, out Point3d loc0);
      plane.RemapToPlaneSpace(pt1, out Point3d loc1);
      plane.RemapToPlaneSpace(pt2, out Point3d loc2);
      Point2d dimPt0 = new Point2d(loc0.X, loc0.Y);
      Point2d dimPt1 = new Point2d(loc1.X, loc1.Y);
      Point2d dimPt2 = new Point2d(loc2.X, loc2.Y);

      // The arguments are the two extension points followed by the point the dimension line passes
      // through.
      LinearDimension linDim0 = new LinearDimension(plane, dimPt0, dimPt1, dimPt2);
      // Aligned makes the measurement run parallel to the two points rather than along a plane
      // axis.
      linDim0.Aligned = true;

      Guid dimId = doc.Objects.AddLinearDimension(linDim0);

      // Redraws only when the dimension was added. The result is Success either way.
      if (dimId != Guid.Empty)
      {
        doc.Views.Redraw();
        return Result.Success;
      }

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class FontTestAcCommand : Command
  {
    public override string EnglishName => "TestFontAc";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Action<string> rlog = (s) => RhinoApp.WriteLine(s);

      // Keeps families whose name contains "Arial" and flattens them into their typefaces.
      var etoFonts = Eto.Drawing.Fonts.AvailableFontFamilies
          .Where(ff => ff.Name.Contains("Arial")).SelectMany(ff => ff.Typefaces);
      rlog("Eto:\r\n====");
      foreach(var ft in etoFonts.Where(ff => ff.Family.Name.Contains("Arial")))
      {
        rlog($"family: *{ft.Family.Name}*, typeface: *{ft.Name}*, bold:{ft.Bold}, weight: {ft.FontStyle}");
      }

      var annotateFonts = Rhino.DocObjects.Font.InstalledFonts()
          .Where(font => font.FamilyName.Contains("Arial"));
      rlog("Rhino:\r\n======");

      return Rhino.Commands.Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class AnnotationTextFontApplyOptionsCommand : Command
  {
    public override string EnglishName => "TestRtfApplyModes";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetOption go = new GetOption();
      go.SetCommandPrompt("Rtf Font Apply Mode");
      // The enum list starts at the current static mode on AnnotationViewModel.
      go.AddOptionEnumList<RtfFontApplyModes>("RtfFontApplyMode", AnnotationViewModel.RtfFontApplyMode);
      // Loops until Get returns anything other than an option pick, such as Enter or cancel. Each
      // pick is applied at once, not at the end.
      while (true)
      {
        GetResult res = go.Get();
        if (res != GetResult.Option)
          break;
        CommandLineOption clo = go.Option();
        if (null == clo)
          continue;
        // The picked list index is cast straight to the enum, so index n becomes the enum value
        // numbered n.
        AnnotationViewModel.RtfFontApplyMode = (RtfFontApplyModes)clo.CurrentListOptionIndex;
      }
      return Result.Success;
    }

  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestOverrideSplashSettings : Command
  {
    /// <summary>
    /// The same Guid as TestSplashCards, so both commands share one persistent settings store.
    /// </summary>
    protected static Guid s_id = new Guid("22b59a32-7fa8-45a9-940c-8e04d58cb3a9");

    protected const string SPLASH_SETTINGS_OVERRIDE_KEY = "Rhino.Splash.SettingsOverride";

    public override string EnglishName => "TestOverrideSplashSettings";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Uses the Windows Forms dialog, not Eto.
      using (System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog()
      {
        InitialDirectory = "C:\\",
        Filter = "Splash Settings (*.json)|*.json",
        FilterIndex = 0,
        RestoreDirectory = true
      })
      {
        // When no settings store is found, the dialog never opens and nothing changes.
        PersistentSettings settings = PersistentSettings.FromPlugInId(s_id);
        if( null != settings )
        {
          if( openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK )
          {
            string filePath = openFileDialog.FileName;
            // Stores the chosen .json path under the override key, replacing any earlier path.
            if( !string.IsNullOrEmpty(filePath) )
              settings.SetString(SPLASH_SETTINGS_OVERRIDE_KEY, filePath);
          }
          else
          {
            // This will remove the key (so the default behavior is used next run);
            settings.DeleteItem(SPLASH_SETTINGS_OVERRIDE_KEY);
          }
        }
      }
      
      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestSplashCards : Command
  {
    protected static Guid s_id = new Guid("22b59a32-7fa8-45a9-940c-8e04d58cb3a9");

    protected const string SPLASH_CARD_VISIBILITY_OVERRIDE_KEY = "Rhino.Splash.ShowCards";

    public override string EnglishName => "SplashCards";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Opens the same settings store as TestOverrideSplashSettings.
      PersistentSettings settings = PersistentSettings.FromPlugInId(s_id);
      if( null != settings )
      {
        // Set the True value to whatever the default value is if we aren't using the overriden settings
        OptionToggle showCardsToggle = new OptionToggle(settings.GetBool(SPLASH_CARD_VISIBILITY_OVERRIDE_KEY, true), Localization.LocalizeCommandOptionName("No", 3287), Localization.LocalizeCommandOptionName("Yes", 3288));
        GetOption gs = new GetOption();
        gs.SetCommandPrompt(Localization.LocalizeString("Select Option", 3285));
        int toggle = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("ShowCards", 3289), ref showCardsToggle);
        // Each click on the toggle flips its value, which is written immediately. Any other result
        // ends the prompt.
        while (GetResult.Option == gs.Get())
        {
          int index = gs.Option().Index;

          // Only the ShowCards toggle's index triggers a write.
          if (toggle == index)
          {
            settings.SetBool(SPLASH_CARD_VISIBILITY_OVERRIDE_KEY, showCardsToggle.CurrentValue);
          }
        }
      }

      return Result.Success;
    }
  }


  [CommandStyle(Style.ScriptRunner)]
  public class ToggleHUDCommand : Command
  {
    public ToggleHUDCommand()
    {
      // Holds the most recently constructed instance.
      Instance = this;
    }

    public static ToggleHUDCommand Instance { get; private set; }

    public override string EnglishName => "ToggleHUD";

    /// <summary>
    /// Static fields shared by every run and by the event handlers. _hudVisible mirrors whether the
    /// conduit is enabled.
    /// </summary>
    private static bool _hudVisible;
    private static DisplayConduit _conduit;
    private static RhinoDoc _doc;

    [SuppressMessage("ReSharper", "PossiblePatternMatchingCastAssignment")]
    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
      _doc = doc;
      // A run with no conduit turns the HUD on, and a run with one turns it off.
      if (_conduit == null)
      {

        // A new conduit starts disabled. UpdateHUD enables it only if sub-object selection is on.
        _conduit = new HUDConduit(_doc);

        RhinoApp.AppSettingsChanged += OnAppSettingsChanged;
        RhinoView.SetActive += OnRhinoSetActive;

        // Must come after _conduit is assigned, because UpdateHUD dereferences it.
        UpdateHUD(_doc);

        RhinoApp.WriteLine("SubObject Select HUD enabled");
      }
      else
      {
        // Disables the conduit and unsubscribes before _conduit is cleared, so the handlers cannot
        // call UpdateHUD on a null conduit.
        _conduit.Enabled = false;
        _hudVisible = false;

        RhinoApp.AppSettingsChanged -= OnAppSettingsChanged;
        RhinoView.SetActive -= OnRhinoSetActive;

        RhinoApp.WriteLine("SubObject Select HUD disabled");

        _conduit = null;
      }

      return Result.Success;
    }

    void OnRhinoSetActive(object sender, ViewEventArgs e)
    {
      UpdateHUD(_doc);
    }

    void OnAppSettingsChanged(object sender, EventArgs e)
    {
      UpdateHUD(_doc);
    }

    void UpdateHUD(RhinoDoc doc)
    {
      // Changes Enabled only when the setting and _hudVisible disagree. The redraw happens every
      // time.
      var isVisibilitySetting = ApplicationSettings.SelectionFilterSettings.SubObjectSelect;
      if (isVisibilitySetting && !_hudVisible)
      {
        _hudVisible = true; _conduit.Enabled = true;
      }
      else if (!isVisibilitySetting && _hudVisible)
      {
        _hudVisible = false; _conduit.Enabled = false;
      }
      _doc.Views.Redraw();
    }

    class HUDConduit : DisplayConduit
    {
      private readonly RhinoDoc _doc;
      /// <summary>
      /// White text on macOS and near-black elsewhere.
      /// </summary>
      public Color textcolor = HostUtils.RunningOnOSX ? Color.White : Color.FromArgb(30, 30, 30);
      public int textHeight = 12;
      public int hudHeight = 22;
      /// <summary>
      /// Read once when the conduit is constructed, so a later appearance change shows only after
      /// the HUD is toggled off and on.
      /// </summary>
      public Color bgcolor = ApplicationSettings.AppearanceSettings.GetPaintColor(ApplicationSettings.PaintColor.NotifierBackground);
      public string str = "SubObject Selection Active";
      public string fontName = "Arial";

      public HUDConduit(RhinoDoc doc)
      {
        _doc = doc;
      }
      protected override void DrawForeground(DrawEventArgs e)
      {
        var dpi = e.Display.DpiScale;
        // Draws only while the HUD is visible, and only in the active viewport of the document's
        // active view.
        if (_hudVisible && e.Viewport.Id == _doc.Views.ActiveView.ActiveViewportID)
        {
          var vsize = e.Viewport.Bounds.Size;
          // The text height is scaled by DPI: 12 at scale 1, 24 at scale 2.
          var fsize = e.Display.Measure2dText(str, new Point2d(vsize.Width / 2, 0), true, 0, (int)(textHeight * dpi), fontName);


          // Rectangle.Inflate grows each side by 17, so the measured width increases by 34 px.
          fsize.Inflate(new Size(17, 0));
          var tp = new Point2d(vsize.Width / 2 - fsize.Width / 2 + 16, 14 * dpi);
          // The height is 22 × dpi, so 22 px at scale 1.
          var r = new Rectangle(vsize.Width - fsize.Width, 0, fsize.Width, (int)(hudHeight * dpi));
          // kind of hack to draw the rounded rect - because doc.Views.ActiveView.CaptureToBitmap makes things blank when background is not opaque
          var loc = new PointF(vsize.Width / 2, r.Height / 2 + r.Y + 8 * dpi);
          // The center sits at half the viewport width and r.Height/2 + 8 × dpi high, which is 19
          // px at scale 1. The stroke width is 0, and the fill is bgcolor at alpha 150 of 255.
          e.Display.DrawRoundedRectangle(loc, r.Width, r.Height, 5 * dpi, bgcolor, 0, Color.FromArgb(150, bgcolor.R, bgcolor.G, bgcolor.B));



          e.Display.Draw2dText(str, textcolor, tp, false, (int)(textHeight * dpi), fontName);
        }
      }
    }
  }

  // Allow forms to be semi see through on Mac
 internal static class FormStyler
{
  /// <summary>
  /// Probes the native control's properties by name, and skips any the type lacks.
  /// </summary>
  public static void ApplyTransparentStyle(Eto.Forms.Control control)
  {
    // Always set the background color to transparent first
    control.BackgroundColor = Eto.Drawing.Colors.Transparent;

    var cObj = control.ControlObject;
    if (cObj != null)
    {
      // Platform-specific transparency setup
      var hasShadowProp = cObj.GetType().GetProperty("HasShadow");
      // The ?. skips the call when the property does not exist on this platform's control.
      hasShadowProp?.SetValue(cObj, false);

      var allowsTransparencyProp = cObj.GetType().GetProperty("AllowsTransparency");
      allowsTransparencyProp?.SetValue(cObj, true);

      var bgProp = cObj.GetType().GetProperty("Background");
      if (bgProp != null)
      {
        // On mac, backgroundColor doesn't show -- needs Background.Opacity
        dynamic existingBrush = bgProp.GetValue(cObj);
        if (existingBrush != null)
        {
          // Clone the existing brush
          dynamic clone = existingBrush.Clone();
          // Reduce opacity to 10% only (not a good idea to do to all controls like combobox)
          clone.Opacity = 0.10;
          bgProp.SetValue(cObj, clone);
        }
      }
      else
      {
        // Try windows....
        var bgColorProp = cObj.GetType().GetProperty("BackgroundColor");
        if (bgColorProp != null)
        {
          // Looks for a public static FromRgba(int, int, int, int) on the property's own type.
          var fromRgbaMethod = bgColorProp.PropertyType.GetMethod("FromRgba",
                                  System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static,
                                  null, new[]
                                  {
                                    typeof(int), typeof(int),
                                    typeof(int), typeof(int)
                                  }, null);
          if (fromRgbaMethod != null)
          {
            // Black at alpha 25 of 255, about 10% opacity.
            var transparentColor = fromRgbaMethod.Invoke(null, new object[] { 0, 0, 0, 25 });
            bgColorProp.SetValue(cObj, transparentColor);
          }
        }
      }
    }
  }
}
}
