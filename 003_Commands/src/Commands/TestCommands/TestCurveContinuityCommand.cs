/*
 * Provides a hidden command that opens a modeless window, one per open document, which marks the
 * joints of tracked curves with clickable text dots showing a continuity class (G0, G1 or G2) or a
 * gap. The command collects any preselected curves and hands their ids to the window. The window
 * keeps the tracked id list and a set of tolerances and colors saved in application settings. Any
 * change of a setting, of the tracked list or of the document leads to Rebuild, which deletes
 * every dot, splits each tracked curve into segments, scores the joints inside each curve and then
 * pairs loose ends of open curves by distance. Document events only mark the analysis dirty so the
 * idle handler rebuilds once, while moved control-point grips trigger rebuilds from a display
 * conduit and from idle, at most every 80 ms. Closing the window saves its position, unhooks its
 * events and removes its dots.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestCurveContinuityCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Open windows keyed by the document's runtime serial number, so each document has at most
    /// one; the Closed handler removes the entry, and rerunning the command for the same document
    /// reuses the window instead of making a second one.
    /// </summary>
    private static readonly System.Collections.Generic.Dictionary<uint, ContinuityDialog> _dialogsByDocId = new System.Collections.Generic.Dictionary<uint, ContinuityDialog>();

    public override string EnglishName => "TestCurveContinuity";

    /// <summary>
    /// Gathers curve ids and passes them to this document's window, creating the window when none
    /// is open.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new Rhino.Input.Custom.GetObject();
      go.SetCommandPrompt("Select curves to analyze continuity (loose curves and polycurves). Press Enter for none");
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
      go.GroupSelect = true;
      // GetMultiple(0, 0) accepts zero objects, so pressing Enter returns without an object result
      // and the window still opens with nothing tracked; only Cancel aborts the command.
      var getResult = go.GetMultiple(0, 0);
      if (getResult == GetResult.Cancel)
        return Result.Cancel;

      var initialObjectIds = new System.Collections.Generic.List<Guid>();
      // Only an Object result carries picked items; the Curve() check drops any reference that
      // does not resolve to curve geometry.
      if (getResult == GetResult.Object)
      {
        for (int i = 0; i < go.ObjectCount; i++)
        {
          var objRef = go.Object(i);
          if (objRef.Curve() != null)
            initialObjectIds.Add(objRef.ObjectId);
        }
        // The picked curves are deselected once their ids are copied, since the ids, not the
        // selection, drive the analysis.
        doc.Objects.UnselectAll();
      }

      // Reuses the open window: it is shown again at its saved position and the new ids are merged
      // into its tracked list, where ids already tracked are ignored.
      if (_dialogsByDocId.TryGetValue(doc.RuntimeSerialNumber, out var existingDialog) && existingDialog != null)
      {
        existingDialog.RestorePosition();
        existingDialog.Show(doc);
        existingDialog.BringToFront();
        existingDialog.AddObjectIds(initialObjectIds);
        return Result.Success;
      }

      // Position is saved in Closing, while the window still exists; Closed then runs Cleanup to
      // unhook the window's document and idle handlers and drops the dictionary entry so the next
      // run builds a fresh window.
      var dialog = new ContinuityDialog(doc);
      _dialogsByDocId[doc.RuntimeSerialNumber] = dialog;
      dialog.Closing += (s, e) => { dialog.SavePosition(); };
      dialog.Closed += (s, e) =>
      {
        dialog.Cleanup();
        _dialogsByDocId.Remove(doc.RuntimeSerialNumber);
      };

      dialog.RestorePosition();
      dialog.Show(doc);
      // Ids are added after Show; AddObjectIds triggers the first Rebuild only if at least one id
      // is new, so an empty pick opens the window with no dots.
      dialog.AddObjectIds(initialObjectIds);

      return Result.Success;
    }

    /// <summary>
    /// Modeless window that owns the analysis state for one document: the tracked ids, the
    /// tolerances and colors, the dots it places in the document's view UI, and the event hooks
    /// that keep those dots current. It implements INotifyPropertyChanged so the color swatches,
    /// bound to this object by property name, see color changes.
    /// </summary>
    private sealed class ContinuityDialog : Form, INotifyPropertyChanged
    {
      /// <summary>
      /// Keys under which every tolerance, size and color is stored in application settings, so
      /// values carry over to later windows and other documents.
      /// </summary>
      private const string G0ToleranceSetting = "TestCurveContinuity_G0Tolerance";
      private const string G1ToleranceSetting = "TestCurveContinuity_G1ToleranceDegrees";
      private const string G2ToleranceSetting = "TestCurveContinuity_G2RelativeTolerance";
      private const string MaxSearchDistanceSetting = "TestCurveContinuity_MaxSearchDistance";
      private const string FlatRadiusSetting = "TestCurveContinuity_FlatRadius";
      private const string DotTextHeightSetting = "TestCurveContinuity_DotTextHeight";
      private const string G0ColorSetting = "TestCurveContinuity_G0Color";
      private const string G1ColorSetting = "TestCurveContinuity_G1Color";
      private const string G2ColorSetting = "TestCurveContinuity_G2Color";
      private const string GapColorSetting = "TestCurveContinuity_GapColor";
      /// <summary>
      /// Defaults used when no saved setting exists and by Restore Defaults; the G0 tolerance has
      /// no constant default because it falls back to the document's absolute tolerance.
      /// </summary>
      private const double DefaultG1ToleranceDegrees = 0.2;
      private const double DefaultG2RelativeTolerance = 0.05;
      private const int DefaultDotTextHeight = 10;
      private const double DefaultFlatRadius = 1000;
      private const double DefaultMaxSearchDistance = 1.0;
      private static readonly System.Drawing.Color DefaultG0Color = System.Drawing.Color.FromArgb(190, 190, 190);
      private static readonly System.Drawing.Color DefaultG1Color = System.Drawing.Color.FromArgb(127, 127, 255);
      private static readonly System.Drawing.Color DefaultG2Color = System.Drawing.Color.White;
      private static readonly System.Drawing.Color DefaultGapColor = System.Drawing.Color.Red;
      /// <summary>
      /// Minimum spacing between rebuilds driven by grip dragging; at 80 ms a drag causes at most
      /// about 12 rebuilds per second.
      /// </summary>
      private static readonly TimeSpan GripRefreshThrottle = System.TimeSpan.FromMilliseconds(80);
      private readonly RhinoDoc _doc;
      /// <summary>
      /// Ids of the curves under analysis, in the order added and without duplicates; Rebuild drops
      /// ids whose object no longer exists or is no longer a curve.
      /// </summary>
      private readonly System.Collections.Generic.List<Guid> _trackedObjectIds = new System.Collections.Generic.List<Guid>();
      /// <summary>
      /// Set by document add, delete and replace events and consumed by the idle handler, so a
      /// burst of events costs one rebuild.
      /// </summary>
      private bool _dirty;
      private bool _analysisEnabled = true;
      private double _g0Tolerance;
      private double _g1ToleranceDegrees;
      private double _g2RelativeTolerance;
      private double _maxSearchDistance;
      private double _flatRadius;
      private int _dotTextHeight;
      private System.Drawing.Color _g0Color;
      private System.Drawing.Color _g1Color;
      private System.Drawing.Color _g2Color;
      private System.Drawing.Color _gapColor;
      /// <summary>
      /// Starts at MinValue so the first drag refresh is never throttled.
      /// </summary>
      private System.DateTime _lastGripRefresh = System.DateTime.MinValue;

      private Label _gapValueLabel;
      private NumericUpDownWithUnitParsing _maxDistStepper;
      private NumericUpDownWithUnitParsing _g0Stepper;
      private NumericUpDownWithUnitParsing _g1Stepper;
      private NumericUpDownWithUnitParsing _g2Stepper;
      private NumericUpDownWithUnitParsing _flatRadiusStepper;
      private NumericUpDownWithUnitParsing _dotTextHeightStepper;
      private LiveDragConduit _liveDragConduit;
      private ToggleSwitch _enabledToggle;

      public event PropertyChangedEventHandler PropertyChanged;

      /// <summary>
      /// CallerMemberName fills in the calling property's name, which is the name the color
      /// swatches bind to.
      /// </summary>
      private void RaisePropertyChanged([CallerMemberName] string propertyName = null)
      {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
      }

      /// <summary>
      /// Each numeric property follows one pattern: ignore an equal value, store it, save it to
      /// settings, then rebuild the dots. Only the color properties raise PropertyChanged, so the
      /// numeric steppers must be updated from code, as ResetToDefaults does.
      /// </summary>
      public double G0Tolerance
      {
        get => _g0Tolerance;
        set
        {
          if (_g0Tolerance == value)
            return;
          _g0Tolerance = value;
          RhinoAppSettings.SetDouble(G0ToleranceSetting, value);
          // The Gap row displays the G0 tolerance as its lower bound, so that label must be
          // refreshed whenever G0 changes.
          UpdateGapValueLabel();
          Rebuild();
        }
      }

      public double MaxSearchDistance
      {
        get => _maxSearchDistance;
        set
        {
          if (_maxSearchDistance == value)
            return;
          _maxSearchDistance = value;
          RhinoAppSettings.SetDouble(MaxSearchDistanceSetting, value);
          Rebuild();
        }
      }

      private void UpdateGapValueLabel()
      {
        // The label is null until BuildLayout creates it. The text uses the invariant culture and
        // at most four decimals: 0.001 shows as ">0.001" and 0.00012345 as ">0.0001".
        if (_gapValueLabel != null)
          _gapValueLabel.Text = string.Format(CultureInfo.InvariantCulture, ">{0:0.####}", _g0Tolerance);
      }

      public double G1ToleranceDegrees
      {
        get => _g1ToleranceDegrees;
        set
        {
          if (_g1ToleranceDegrees == value)
            return;
          _g1ToleranceDegrees = value;
          RhinoAppSettings.SetDouble(G1ToleranceSetting, value);
          Rebuild();
        }
      }

      public double G2RelativeTolerance
      {
        get => _g2RelativeTolerance;
        set
        {
          if (_g2RelativeTolerance == value)
            return;
          _g2RelativeTolerance = value;
          RhinoAppSettings.SetDouble(G2ToleranceSetting, value);
          Rebuild();
        }
      }

      public double FlatRadius
      {
        get => _flatRadius;
        set
        {
          if (_flatRadius == value)
            return;
          _flatRadius = value;
          RhinoAppSettings.SetDouble(FlatRadiusSetting, value);
          Rebuild();
        }
      }

      public int DotTextHeight
      {
        get => _dotTextHeight;
        set
        {
          if (_dotTextHeight == value)
            return;
          _dotTextHeight = value;
          RhinoAppSettings.SetInteger(DotTextHeightSetting, value);
          Rebuild();
        }
      }

      /// <summary>
      /// Colors are held as System.Drawing colors and saved as ARGB integers, but exposed as Eto
      /// colors for the bound swatches; comparing after conversion means setting an equal color
      /// does nothing.
      /// </summary>
      public Eto.Drawing.Color G0Color
      {
        get => _g0Color.ToEto();
        set
        {
          var systemDrawingColor = value.ToSystemDrawing();
          if (_g0Color == systemDrawingColor) return;
          _g0Color = systemDrawingColor;
          RhinoAppSettings.SetInteger(G0ColorSetting, systemDrawingColor.ToArgb());
          // Lets the swatch bound to this property redraw, including when ResetToDefaults sets the
          // color from code.
          RaisePropertyChanged();
          Rebuild();
        }
      }

      public Eto.Drawing.Color G1Color
      {
        get => _g1Color.ToEto();
        set
        {
          var systemDrawingColor = value.ToSystemDrawing();
          if (_g1Color == systemDrawingColor) return;
          _g1Color = systemDrawingColor;
          RhinoAppSettings.SetInteger(G1ColorSetting, systemDrawingColor.ToArgb());
          RaisePropertyChanged();
          Rebuild();
        }
      }

      public Eto.Drawing.Color G2Color
      {
        get => _g2Color.ToEto();
        set
        {
          var systemDrawingColor = value.ToSystemDrawing();
          if (_g2Color == systemDrawingColor) return;
          _g2Color = systemDrawingColor;
          RhinoAppSettings.SetInteger(G2ColorSetting, systemDrawingColor.ToArgb());
          RaisePropertyChanged();
          Rebuild();
        }
      }

      public Eto.Drawing.Color GapColor
      {
        get => _gapColor.ToEto();
        set
        {
          var systemDrawingColor = value.ToSystemDrawing();
          if (_gapColor == systemDrawingColor) return;
          _gapColor = systemDrawingColor;
          RhinoAppSettings.SetInteger(GapColorSetting, systemDrawingColor.ToArgb());
          RaisePropertyChanged();
          Rebuild();
        }
      }

      public ContinuityDialog(RhinoDoc doc)
      {
        _doc = doc;
        // -1 marks a setting that was never saved: any value at or below zero falls back to the
        // document's model absolute tolerance, so the G0 default follows each document's units.
        _g0Tolerance = RhinoAppSettings.GetDouble(G0ToleranceSetting, -1);
        if (_g0Tolerance <= 0)
          _g0Tolerance = doc.ModelAbsoluteTolerance;
        _g1ToleranceDegrees = RhinoAppSettings.GetDouble(G1ToleranceSetting, DefaultG1ToleranceDegrees);
        _g2RelativeTolerance = RhinoAppSettings.GetDouble(G2ToleranceSetting, DefaultG2RelativeTolerance);
        _maxSearchDistance = RhinoAppSettings.GetDouble(MaxSearchDistanceSetting, DefaultMaxSearchDistance);
        _flatRadius = RhinoAppSettings.GetDouble(FlatRadiusSetting, DefaultFlatRadius);
        _dotTextHeight = RhinoAppSettings.GetInteger(DotTextHeightSetting, DefaultDotTextHeight);
        // Colors round-trip through ToArgb and FromArgb, so alpha is kept along with the RGB
        // channels.
        _g0Color = Color.FromArgb(RhinoAppSettings.GetInteger(G0ColorSetting, DefaultG0Color.ToArgb()));
        _g1Color = Color.FromArgb(RhinoAppSettings.GetInteger(G1ColorSetting, DefaultG1Color.ToArgb()));
        _g2Color = Color.FromArgb(RhinoAppSettings.GetInteger(G2ColorSetting, DefaultG2Color.ToArgb()));
        _gapColor = Color.FromArgb(RhinoAppSettings.GetInteger(GapColorSetting, DefaultGapColor.ToArgb()));

        AutoSize = true;
        Resizable = false;
        Title = "Curve Continuity";
        this.UseRhinoStyle();
        Minimizable = false;
        Maximizable = false;
        ShowInTaskbar = false;

        BuildLayout();
        // The conduit is enabled at once so viewport redraws during a grip drag can refresh the
        // dots.
        _liveDragConduit = new LiveDragConduit(this) { Enabled = true };
        // These are static events covering every document; until Cleanup removes the handlers they
        // keep this window referenced and reacting, which is why the Closed handler in RunCommand
        // calls it.
        RhinoDoc.ReplaceRhinoObject += OnReplaceRhinoObject;
        RhinoDoc.AddRhinoObject += OnRhinoObjectChanged;
        RhinoDoc.DeleteRhinoObject += OnRhinoObjectChanged;
        RhinoApp.Idle += OnIdle;
      }

      private void BuildLayout()
      {
        // Top row buttons: add curves, remove curves, clear all tracked curves, and restore
        // default settings.
        var addButton = new ImageButton(ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3629));
        addButton.Click += (_, _) => AddObjects();
        addButton.CanFocus = true;

        var removeButton = new ImageButton(ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3630));
        removeButton.Click += (_, _) => RemoveObjects();
        removeButton.CanFocus = true;

        var clearButton = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, Localization.LocalizeString("Clear All Objects", 3631));
        clearButton.Click += (_, _) => ClearAllObjects();
        clearButton.CanFocus = true;

        var defaultsButton = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, Localization.LocalizeString("Restore Defaults", 3632));
        defaultsButton.Click += (_, _) => ResetToDefaults();
        defaultsButton.CanFocus = true;

        var topRowButtonLayout = new TopRowButtonLayout
        {
          ItemPadding = 0,
          Items =
          {
            addButton,
            removeButton,
            clearButton,
            defaultsButton,
          }
        };

        _enabledToggle = new ToggleSwitch
        {
          ToolTip = Localization.LocalizeString("Toggle Continuity Analysis", 3633),
          IsOn = true
        };
        // IsOn is read on MouseUp and copied into _analysisEnabled; while off, Rebuild removes the
        // dots and returns without placing new ones.
        _enabledToggle.MouseUp += (_, _) =>
        {
          _analysisEnabled = _enabledToggle.IsOn;
          Rebuild();
        };

        // Setting DataContext to the window lets each ColorDrawable bind to the color property
        // named in its constructor.
        DataContext = this;

        var colorHeight = Rhino.Runtime.HostUtils.RunningOnOSX ? 15 : 20;
        var g0ColorDrawable = new ColorDrawable(nameof(G0Color), 30, colorHeight) { FullWidth = true };
        var g1ColorDrawable = new ColorDrawable(nameof(G1Color), 30, colorHeight) { FullWidth = true };
        var g2ColorDrawable = new ColorDrawable(nameof(G2Color), 30, colorHeight) { FullWidth = true };
        var gapColorDrawable = new ColorDrawable(nameof(GapColor), 30, colorHeight) { FullWidth = true };

        const int ValueWidth = 75;
        const int LabelWidth = 90;
        // Each stepper's range bounds what can reach its property: max dist 0.001 to 10000, G0 0
        // to 100, G1 0.001 to 90 degrees, G2 0 to 1.
        _maxDistStepper = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 3,
          MinValue = 0.001,
          MaxValue = 10000,
          Increment = 0.1,
          Value = MaxSearchDistance,
          Width = ValueWidth
        };
        // Stepper changes flow into the properties, which save and rebuild; the property's
        // equality check stops a rebuild when the value did not actually change.
        _maxDistStepper.ValueChanged += (_, _) => MaxSearchDistance = _maxDistStepper.Value;
        _gapValueLabel = new Label { Width = ValueWidth };
        UpdateGapValueLabel();
        _g0Stepper = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 4,
          MinValue = 0.0,
          MaxValue = 100,
          Increment = 0.0001,
          Value = G0Tolerance,
          Width = ValueWidth
        };
        _g0Stepper.ValueChanged += (_, _) => G0Tolerance = _g0Stepper.Value;
        _g1Stepper = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 3,
          MinValue = 0.001,
          MaxValue = 90,
          Increment = 0.01,
          Value = G1ToleranceDegrees,
          Width = ValueWidth
        };
        _g1Stepper.ValueChanged += (_, _) => G1ToleranceDegrees = _g1Stepper.Value;
        // Keeping G2 between 0 and 1 keeps the value Rebuild passes to the kink definition, one
        // minus this tolerance, in the same range: 0 gives 1.0 and 1 gives 0.
        _g2Stepper = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 3,
          MinValue = 0,
          MaxValue = 1,
          Increment = 0.001,
          Value = G2RelativeTolerance,
          Width = ValueWidth
        };
        _g2Stepper.ValueChanged += (_, _) => G2RelativeTolerance = _g2Stepper.Value;
        // The floor of RhinoMath.ZeroTolerance keeps the flat radius above zero, since Rebuild
        // divides by it to get the flat curvature threshold.
        _flatRadiusStepper = new NumericUpDownByOrderOfMagnitude
        {
          Value = FlatRadius,
          MinValue = RhinoMath.ZeroTolerance,
          MaxValue = double.MaxValue,
          Width = ValueWidth
        };
        _flatRadiusStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged
          | NumericUpDownWithUnitParsingUpdateMode.Focus;
        _flatRadiusStepper.ValueChanged += (_, _) => FlatRadius = _flatRadiusStepper.Value;
        // Text height is limited to 8 to 15 with no decimals, and the value is truncated to int on
        // the way to DotTextHeight.
        _dotTextHeightStepper = new NumericUpDownWithUnitParsing(true)
        {
          DecimalPlaces = 0,
          MinValue = 8,
          MaxValue = 15,
          Increment = 1,
          Value = DotTextHeight,
          Width = ValueWidth
        };
        _dotTextHeightStepper.ValueChanged += (_, _) => DotTextHeight = (int)_dotTextHeightStepper.Value;

        static Panel ColorPanel(ColorDrawable colorDrawable)
        {
          colorDrawable.CanFocus = true;
          return new Panel { Content = colorDrawable };
        }

        static Panel FixedWidthCell(Control content, int width) => new Panel { Width = width, Content = content };

        var maxDistLabel = new SecondaryLabel(Localization.LocalizeString("Max dist", 3638)) { ToolTip = Localization.LocalizeString("Distance in model units. The farthest apart two curve ends\ncan be and still be searched for as a candidate join.", 3639) };
        var gapLabel = new SecondaryLabel(Localization.LocalizeString("Gap", 3640)) { ToolTip = Localization.LocalizeString("Ends farther apart than the G0 tolerance (and no farther\nthan Max dist) are reported as a gap, not scored G0/G1/G2.", 3641) };
        var g0Label = new SecondaryLabel("G0") { ToolTip = Localization.LocalizeString("Distance in model units. Ends farther apart than this\nwill not be considered touching (positionally continuous).", 3634) };
        var g1Label = new SecondaryLabel("G1") { ToolTip = Localization.LocalizeString("Angle in degrees. Tangent angles larger than this\nwill not be considered tangency continuous.", 3635) };
        var g2Label = new SecondaryLabel("G2") { ToolTip = Localization.LocalizeString("Relative curvature. Curvature differences larger than this\nwill not be considered curvature continuous.", 3636) };
        var flatLabel = new SecondaryLabel(Localization.LocalizeString("Flat", 3642)) { ToolTip = Localization.LocalizeString("A radius of curvature that is equal to or larger than the flat radius\nwill be interpreted as flat (that is, having zero curvature).", 3643) };
        var textDotLabel = new SecondaryLabel(Localization.LocalizeString("Textdot Size", 3637));
        // Seven rows of label, value and optional color swatch; the Gap row shows a read-only
        // label because its threshold is the G0 tolerance, not a setting of its own.
        var settingsLayout = new Eto.Forms.TableLayout
        {
          Spacing = new Eto.Drawing.Size(6, 4),
          Rows =
          {
            new Eto.Forms.TableRow(FixedWidthCell(maxDistLabel, LabelWidth), FixedWidthCell(_maxDistStepper, ValueWidth), null),
            new Eto.Forms.TableRow(FixedWidthCell(gapLabel, LabelWidth), FixedWidthCell(_gapValueLabel, ValueWidth), FixedWidthCell(ColorPanel(gapColorDrawable), ValueWidth)),
            new Eto.Forms.TableRow(FixedWidthCell(g0Label, LabelWidth), FixedWidthCell(_g0Stepper, ValueWidth), FixedWidthCell(ColorPanel(g0ColorDrawable), ValueWidth)),
            new Eto.Forms.TableRow(FixedWidthCell(g1Label, LabelWidth), FixedWidthCell(_g1Stepper, ValueWidth), FixedWidthCell(ColorPanel(g1ColorDrawable), ValueWidth)),
            new Eto.Forms.TableRow(FixedWidthCell(g2Label, LabelWidth), FixedWidthCell(_g2Stepper, ValueWidth), FixedWidthCell(ColorPanel(g2ColorDrawable), ValueWidth)),
            new Eto.Forms.TableRow(FixedWidthCell(flatLabel, LabelWidth), FixedWidthCell(_flatRadiusStepper, ValueWidth), null),
            new Eto.Forms.TableRow(FixedWidthCell(textDotLabel, LabelWidth), FixedWidthCell(_dotTextHeightStepper, ValueWidth), null),
          }
        };

        var buttonsWrapper = new Eto.Forms.TableLayout
        {
          Padding = new Eto.Drawing.Padding(0, 5, 0, 0),
          Rows =
          {
            null,
            new Eto.Forms.TableRow(null, _enabledToggle),
            null
          }
        };
        var topLayout = new StackLayout
        {
          Orientation = Orientation.Horizontal,
          Padding = new Eto.Drawing.Padding(5, Rhino.Runtime.HostUtils.RunningOnOSX ? 8 : 5, DefaultDotTextHeight, 5),
          Spacing = 4,
          VerticalContentAlignment = VerticalAlignment.Stretch,
          Items =
          {
            new StackLayoutItem(topRowButtonLayout, true),
            buttonsWrapper
          }
        };

        var mainLayout = new DynamicLayout
        {
          Padding = 0,
          Spacing = new Eto.Drawing.Size(6, 4),
        };
        mainLayout.AddRow(topLayout);
        mainLayout.AddRow(new Panel { Padding = new Eto.Drawing.Padding(DefaultDotTextHeight, 0, DefaultDotTextHeight, DefaultDotTextHeight), Content = settingsLayout });

        Content = mainLayout;
      }

      /// <summary>
      /// Undoes what the constructor set up: the static document and idle subscriptions, the
      /// conduit and the dots, then clears the tracked ids and redraws so the removed dots
      /// disappear from the viewports.
      /// </summary>
      public void Cleanup()
      {
        RhinoDoc.ReplaceRhinoObject -= OnReplaceRhinoObject;
        RhinoDoc.AddRhinoObject -= OnRhinoObjectChanged;
        RhinoDoc.DeleteRhinoObject -= OnRhinoObjectChanged;
        RhinoApp.Idle -= OnIdle;
        if (_liveDragConduit != null)
        {
          _liveDragConduit.Enabled = false;
          _liveDragConduit = null;
        }
        RemoveAllDots();
        _trackedObjectIds.Clear();
        _doc.Views.Redraw();
      }

      /// <summary>
      /// Removes every ContinuityDot in this document's view UI, found by type rather than from a
      /// stored list.
      /// </summary>
      private void RemoveAllDots()
      {
        var existing = _doc.ViewUserInterface.Find<ContinuityDot>();
        if (existing.Length > 0)
          _doc.ViewUserInterface.Remove(existing);
      }

      /// <summary>
      /// Each property assignment rebuilds once if its value changes, so a reset can rebuild up to
      /// ten times. The steppers are updated afterwards because the numeric properties raise no
      /// change notification; values the steppers hand back unchanged are ignored by the setters'
      /// equality checks.
      /// </summary>
      private void ResetToDefaults()
      {
        // G0 resets to the document's absolute tolerance, matching the constructor's fallback.
        G0Tolerance = _doc.ModelAbsoluteTolerance;
        G1ToleranceDegrees = DefaultG1ToleranceDegrees;
        G2RelativeTolerance = DefaultG2RelativeTolerance;
        MaxSearchDistance = DefaultMaxSearchDistance;
        FlatRadius = DefaultFlatRadius;
        DotTextHeight = DefaultDotTextHeight;
        G0Color = DefaultG0Color.ToEto();
        G1Color = DefaultG1Color.ToEto();
        G2Color = DefaultG2Color.ToEto();
        GapColor = DefaultGapColor.ToEto();

        _maxDistStepper.Value = MaxSearchDistance;
        _g0Stepper.Value = G0Tolerance;
        _g1Stepper.Value = G1ToleranceDegrees;
        _g2Stepper.Value = G2RelativeTolerance;
        _flatRadiusStepper.Value = FlatRadius;
        _dotTextHeightStepper.Value = DotTextHeight;
      }

      /// <summary>
      /// Unlike the command's first pick, this prompt requires at least one curve; any non-success
      /// result, such as a cancel, leaves the tracked list as it was.
      /// </summary>
      public void AddObjects()
      {
        var go = new Rhino.Input.Custom.GetObject();
        go.SetCommandPrompt("Select curves to analyze continuity (loose curves and polycurves)");
        go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
        go.GroupSelect = true;
        go.GetMultiple(1, 0);
        if (go.CommandResult() != Result.Success)
          return;

        var newIds = new System.Collections.Generic.List<Guid>();
        for (int i = 0; i < go.ObjectCount; i++)
        {
          var objRef = go.Object(i);
          if (objRef.Curve() != null)
            newIds.Add(objRef.ObjectId);
        }
        _doc.Objects.UnselectAll();
        AddObjectIds(newIds);
      }

      /// <summary>
      /// Merges ids in order, skipping ones already tracked, which keeps the list free of
      /// duplicates; Rebuild runs only if at least one id was new, so an empty sequence does
      /// nothing.
      /// </summary>
      public void AddObjectIds(System.Collections.Generic.IEnumerable<Guid> ids)
      {
        var added = false;
        foreach (var id in ids)
        {
          if (!_trackedObjectIds.Contains(id))
          {
            _trackedObjectIds.Add(id);
            added = true;
          }
        }
        if (added)
          Rebuild();
      }

      /// <summary>
      /// Picked ids that are not tracked are simply not found by Remove; Rebuild runs whether or
      /// not any id was removed.
      /// </summary>
      private void RemoveObjects()
      {
        var go = new Rhino.Input.Custom.GetObject();
        go.SetCommandPrompt("Select tracked curves to remove from continuity analysis");
        go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
        go.GroupSelect = true;
        go.GetMultiple(1, 0);
        if (go.CommandResult() != Result.Success)
          return;

        for (int i = 0; i < go.ObjectCount; i++)
        {
          var objRef = go.Object(i);
          _trackedObjectIds.Remove(objRef.ObjectId);
        }
        _doc.Objects.UnselectAll();
        Rebuild();
      }

      private void ClearAllObjects()
      {
        _trackedObjectIds.Clear();
        Rebuild();
      }

      /// <summary>
      /// The conduit draws for every document's viewports, so only redraws of this window's
      /// document are acted on.
      /// </summary>
      private void OnLiveDragConduitDraw(RhinoDoc doc)
      {
        if (doc == null || doc.RuntimeSerialNumber != _doc.RuntimeSerialNumber)
          return;
        MaybeRefreshForLiveDrag();
      }

      /// <summary>
      /// Document events arrive for any document and often in bursts; they only mark the analysis
      /// dirty and OnIdle does the rebuild.
      /// </summary>
      private void OnReplaceRhinoObject(object sender, RhinoReplaceObjectEventArgs e) => _dirty = true;
      private void OnRhinoObjectChanged(object sender, RhinoObjectEventArgs e) => _dirty = true;
      /// <summary>
      /// Checks for a live drag first, then rebuilds once if an event marked the state dirty since
      /// the last idle.
      /// </summary>
      private void OnIdle(object sender, System.EventArgs e)
      {
        MaybeRefreshForLiveDrag();

        if (!_dirty)
          return;

        _dirty = false;
        Rebuild();
      }

      /// <summary>
      /// Rebuilds while grips of a tracked curve have moved, but no more often than
      /// GripRefreshThrottle: a call 50 ms after the last refresh is skipped, one 80 ms or more
      /// after it rebuilds and restamps the time. Rebuild then reads the moved grip positions
      /// through TryBuildLiveCurve.
      /// </summary>
      private void MaybeRefreshForLiveDrag()
      {
        if (!IsAnyTrackedObjectBeingDragged())
          return;

        if (DateTime.UtcNow - _lastGripRefresh < GripRefreshThrottle)
          return;

        _lastGripRefresh = System.DateTime.UtcNow;
        Rebuild();
      }

      /// <summary>
      /// True when any tracked object that still exists has grips turned on and at least one grip
      /// reports Moved. It is also handed to each dot so hover is turned off during a drag.
      /// </summary>
      private bool IsAnyTrackedObjectBeingDragged()
      {
        foreach (var id in _trackedObjectIds)
        {
          var obj = _doc.Objects.FindId(id);
          if (obj == null || !obj.GripsOn)
            continue;
          var grips = obj.GetGrips();
          if (grips == null)
            continue;
          if (grips.Any(g => g.Moved))
            return true;
        }
        return false;
      }

      /// <summary>
      /// Builds a preview of the curve as the grips currently place it: a NURBS copy of the stored
      /// geometry with every grip's current location written into the control points it maps to.
      /// Returns null when grips are off or absent, none has moved, the geometry is not a curve or
      /// cannot convert, or no grip maps to a control point; the caller then uses the stored
      /// geometry.
      /// </summary>
      private static Curve TryBuildLiveCurve(RhinoObject obj)
      {
        if (!obj.GripsOn)
          return null;

        var grips = obj.GetGrips();
        if (grips == null || grips.Length == 0)
          return null;

        if (!grips.Any(g => g.Moved))
          return null;

        if (!(obj.Geometry is Curve geometry))
          return null;
        var nurbs = geometry.ToNurbsCurve();
        if (nurbs == null)
          return null;

        bool applied = false;
        foreach (var grip in grips)
        {
          int[] cvIndices = null;
          // A grip that maps to no control points is skipped; one grip may map to several indices,
          // and each gets the same location.
          if (grip.GetCurveCVIndices(ref cvIndices) == 0)
            continue;
          foreach (var idx in cvIndices)
          {
            nurbs.Points.SetPoint(idx, grip.CurrentLocation);
            applied = true;
          }
        }

        return applied ? nurbs : null;
      }

      // A tracked curve split into its ordered segments.
      private sealed class CurveOwner
      {
        /// <summary>
        /// Segments in curve order; never empty, because Rebuild falls back to the whole curve.
        /// </summary>
        public Curve[] Segments;
        /// <summary>
        /// A closed curve gets a joint from its last segment back to its first instead of two free
        /// ends.
        /// </summary>
        public bool IsClosed;
      }

      // One loose end of an open curve or polycurve.
      private sealed class FreeEnd
      {
        /// <summary>
        /// AtEnd true means the segment's end point is the free end, false its start point.
        /// </summary>
        public Curve Segment;
        public bool AtEnd;
        /// <summary>
        /// Cached so the pairwise distance search need not evaluate curves again.
        /// </summary>
        public Point3d Location;
      }

      /// <summary>
      /// Recomputes all dots from scratch. It first records where expanded dots were so
      /// replacements near those spots open expanded too, then removes every dot, so turning
      /// analysis off or having no valid curves leaves no dots.
      /// </summary>
      private void Rebuild()
      {
        var existing = _doc.ViewUserInterface.Find<ContinuityDot>();
        var expandedLocations = new List<Point3d>();
        foreach (var dot in existing)
        {
          if (dot.IsExpanded)
            expandedLocations.Add(dot.Location);
        }

        if (existing.Length > 0)
          _doc.ViewUserInterface.Remove(existing);

        if (!_analysisEnabled)
        {
          _doc.Views.Redraw();
          return;
        }

        // Resolves each tracked id to current geometry, preferring the grip-edited live curve, and
        // keeps only ids that still resolve to a curve; the tracked list is rewritten from
        // validIds, so deleted objects drop out for good.
        var curveOwners = new List<CurveOwner>();
        var validIds = new List<Guid>();
        foreach (var id in _trackedObjectIds)
        {
          var obj = _doc.Objects.FindId(id);
          if (obj == null)
            continue;
          var liveCurve = TryBuildLiveCurve(obj);
          var curve = liveCurve ?? obj.Geometry as Curve;
          if (curve == null)
            continue;
          validIds.Add(id);

          var segments = curve.DuplicateSegments();
          // A live curve is one NURBS curve, so it is cut back into the polycurve's segment
          // domains to keep its interior joints.
          if (liveCurve != null && obj.Geometry is PolyCurve polyCurve && polyCurve.SegmentCount > 1)
          {
            var liveSegments = Enumerable.Range(0, polyCurve.SegmentCount)
              .Select(i => liveCurve.Trim(polyCurve.SegmentDomain(i))).ToArray();
            if (liveSegments.All(s => s != null))
              segments = liveSegments;
          }
          // If DuplicateSegments returns nothing, the whole curve becomes the single segment, so
          // every owner has at least one segment for the index arithmetic below.
          if (segments.Length == 0)
            segments = new Curve[] { curve.DuplicateCurve() };
          curveOwners.Add(new CurveOwner { Segments = segments, IsClosed = curve.IsClosed });
        }
        _trackedObjectIds.Clear();
        _trackedObjectIds.AddRange(validIds);

        if (curveOwners.Count == 0)
        {
          _doc.Views.Redraw();
          return;
        }

        // The settings map onto the kink definition: the G1 angle passes through, the second
        // argument is one minus the G2 relative tolerance (0.05 gives 0.95), and the flat
        // curvature threshold is the reciprocal of the flat radius (1000 gives 0.001, the
        // curvature of a radius-1000 arc).
        var ckd = new CurveKinkDefinition(
          _g1ToleranceDegrees,
          1.0 - _g2RelativeTolerance,
          true,
          true)
        {
          CurvatureKinkZeroTolerance = 1.0 / _flatRadius
        };
        // The finally block disposes the kink definition even if dot creation throws.
        try
        {
          // The G0 tolerance doubles as dot spacing: a joint within that distance of an already
          // placed dot gets no second dot.
          var dotDedupeTolerance = _g0Tolerance;
          var placedDotLocations = new List<Point3d>();
          // One delegate shared by every dot, so each can ask at hover time whether a drag is in
          // progress.
          var isDragActive = new System.Func<bool>(IsAnyTrackedObjectBeingDragged);

          // Done in two passes. Pass one places a dot at every joint inside each
          // curve and collects the free ends of open curves. Pass two pairs free ends
          // within the max search distance, closest first, reporting each pair as a
          // joint when within the G0 tolerance and as a gap otherwise.
          var freeEnds = new System.Collections.Generic.List<FreeEnd>();
          for (int ownerIndex = 0; ownerIndex < curveOwners.Count; ownerIndex++)
          {
            var owner = curveOwners[ownerIndex];
            var segments = owner.Segments;

            // Interior joints link segment i's end to segment i + 1's start; a single-segment
            // curve has none.
            for (int i = 0; i < segments.Length - 1; i++)
            {
              CreateJointDot(ckd, placedDotLocations, expandedLocations, dotDedupeTolerance, isDragActive,
                segments[i], atEndBelow: true, segments[i + 1], atEndAbove: false);
            }

            // Segments always has at least one element here, so this only tests closure; a closed
            // single-segment curve gets one joint where its end meets its start.
            if (owner.IsClosed && segments.Length >= 1)
            {
              CreateJointDot(ckd, placedDotLocations, expandedLocations, dotDedupeTolerance, isDragActive,
                segments[segments.Length - 1], atEndBelow: true, segments[0], atEndAbove: false);
            }
            else
            {
              // An open curve contributes its first segment's start and its last segment's end;
              // with one segment both come from that segment.
              freeEnds.Add(new FreeEnd { Segment = segments[0], AtEnd = false, Location = segments[0].PointAtStart });
              freeEnds.Add(new FreeEnd { Segment = segments[segments.Length - 1], AtEnd = true, Location = segments[segments.Length - 1].PointAtEnd });
            }
          }

          // Every pair of free ends, including the two ends of one open curve, is a candidate if
          // no farther apart than the max search distance; each pair is compared, so the cost
          // grows with the square of the free end count.
          var candidates = new System.Collections.Generic.List<(int a, int b, double distance)>();
          for (int i = 0; i < freeEnds.Count; i++)
          {
            for (int j = i + 1; j < freeEnds.Count; j++)
            {
              var distance = freeEnds[i].Location.DistanceTo(freeEnds[j].Location);
              if (distance <= _maxSearchDistance)
                candidates.Add((i, j, distance));
            }
          }

          // Closest pairs come first, so each end is claimed by its nearest partner before any
          // farther one is considered.
          candidates.Sort((x, y) => x.distance.CompareTo(y.distance));

          var joinedEnds = new System.Collections.Generic.HashSet<int>();
          // Touching pairs, within the G0 tolerance, are always scored even if an end is already
          // claimed, so three or more ends at one point are each checked while ClaimDotLocation
          // keeps it to one dot. A farther pair becomes a gap only when neither end is claimed.
          // With G0 0.001 and max dist 1.0, ends 0.0005 apart get a joint dot and unclaimed ends
          // 0.4 apart get a gap dot.
          foreach (var (a, b, distance) in candidates)
          {
            var eitherClaimed = joinedEnds.Contains(a) || joinedEnds.Contains(b);
            var positionallyContinuous = distance <= dotDedupeTolerance;

            if (!positionallyContinuous && eitherClaimed)
              continue;

            var endA = freeEnds[a];
            var endB = freeEnds[b];
            joinedEnds.Add(a);
            joinedEnds.Add(b);

            if (positionallyContinuous)
            {
              CreateJointDot(ckd, placedDotLocations, expandedLocations, dotDedupeTolerance, isDragActive,
                endA.Segment, endA.AtEnd, endB.Segment, endB.AtEnd);
            }
            else
            {
              CreateGapDot(placedDotLocations, expandedLocations, dotDedupeTolerance, isDragActive,
                distance, endA.Location, endB.Location);
            }
          }

          _doc.Views.Redraw();
        }
        finally
        {
          ckd?.Dispose();
        }
      }

      /// <summary>
      /// Scores one joint and adds its dot. The joint point is taken from segBelow; if a dot
      /// already sits within the G0 tolerance of it, nothing is added.
      /// </summary>
      private void CreateJointDot(
        CurveKinkDefinition ckd,
        System.Collections.Generic.List<Point3d> placedDotLocations,
        System.Collections.Generic.List<Point3d> expandedLocations,
        double dotDedupeTolerance,
        System.Func<bool> isDragActive,
        Curve segBelow, bool atEndBelow,
        Curve segAbove, bool atEndAbove)
      {
        var joint = atEndBelow ? segBelow.PointAtEnd : segBelow.PointAtStart;
        if (!ClaimDotLocation(placedDotLocations, joint, dotDedupeTolerance))
          return;

        // Distance between the two meeting ends, shown as the G0 line of the expanded text.
        var gap = joint.DistanceTo(atEndAbove ? segAbove.PointAtEnd : segAbove.PointAtStart);

        // Both tangents follow one path running into the joint along segBelow and out along
        // segAbove, whatever the segments' own directions, so a smooth joint gives an angle near 0
        // even when two curves meet end to end.
        var incoming = IncomingTangent(segBelow, atEndBelow);
        var outgoing = OutgoingTangent(segAbove, atEndAbove);
        // VectorAngle returns radians; for example 0.0035 radians becomes about 0.2 degrees.
        var tangentAngle = Vector3d.VectorAngle(incoming, outgoing) * 180.0 / Math.PI;

        var tangentKink = ckd.IsTangentKink(incoming, outgoing);
        var curvatureKink = ckd.IsCurvatureKink(
          CurvatureAtEnd(segBelow, atEndBelow),
          CurvatureAtEnd(segAbove, atEndAbove));
        var anyKink = tangentKink || curvatureKink;

        // The curvature figure stays NaN in the text when the ratio cannot be computed. Otherwise
        // it is one minus the radius ratio, so a ratio of 0.97 gives 0.03; a valid dimensionless
        // kink above the definition's KinkAngleDegrees forces the ratio to 0, giving 1.
        double curvatureDifference = double.NaN;
        if (ckd.ComputeCurvatureRadiusRatio(
            CurvatureAtEnd(segBelow, atEndBelow),
            CurvatureAtEnd(segAbove, atEndAbove),
            out var ratio,
            out var dimensionlessKink))
        {
          if (RhinoMath.IsValidDouble(dimensionlessKink) &&
              dimensionlessKink > ckd.KinkAngleDegrees)
            ratio = 0.0;
          curvatureDifference = 1.0 - ratio;
        }

        string gLabel;
        Color dotColor;
        // No tangent kink and no curvature kink gives G2; a curvature kink alone gives G1; a
        // tangent kink gives G0 whatever the curvature.
        if (!tangentKink && !anyKink)
        {
          gLabel = "G2";
          dotColor = _g2Color;
        }
        else if (!tangentKink)
        {
          gLabel = "G1";
          dotColor = _g1Color;
        }
        else
        {
          gLabel = "G0";
          dotColor = _g0Color;
        }

        // Lists the gap, the tangent angle in degrees and the curvature difference; this
        // string.Format uses the current culture, unlike the invariant Gap label.
        var expandedText = string.Format(
          "G0 {0:0.######}\nG1 {1:0.###}°\nG2 {2:0.###}",
          gap,
          tangentAngle,
          curvatureDifference);

        var dot = new ContinuityDot(
          _doc, joint, gLabel, expandedText, dotColor, _dotTextHeight, isDragActive);
        // Reopens the dot expanded if an expanded dot was near this spot before the rebuild.
        if (WasExpanded(expandedLocations, joint))
          dot.SetExpanded(true);
        _doc.ViewUserInterface.Add(dot);
      }

      /// <summary>
      /// Places a gap dot at the midpoint of the two ends, so ends at (0,0,0) and (0.4,0,0) give
      /// (0.2,0,0); it is labeled X, carries only the distance, and obeys the same spacing rule as
      /// joint dots.
      /// </summary>
      private void CreateGapDot(
        System.Collections.Generic.List<Point3d> placedDotLocations,
        System.Collections.Generic.List<Point3d> expandedLocations,
        double dotDedupeTolerance,
        System.Func<bool> isDragActive,
        double distance,
        Point3d locationA,
        Point3d locationB)
      {
        var joint = Point3d.Divide(locationA + locationB, 2.0);
        if (!ClaimDotLocation(placedDotLocations, joint, dotDedupeTolerance))
          return;

        var expandedText = string.Format("G0 {0:0.######}", distance);

        var dot = new ContinuityDot(
          _doc, joint, "X", expandedText, _gapColor, _dotTextHeight, isDragActive);
        if (WasExpanded(expandedLocations, joint))
          dot.SetExpanded(true);
        _doc.ViewUserInterface.Add(dot);
      }

      /// <summary>
      /// Uses the max search distance rather than the G0 tolerance, so a dot whose joint moved
      /// during a drag still finds its old expanded position; any new dot within that distance of
      /// any previously expanded dot opens expanded.
      /// </summary>
      private bool WasExpanded(System.Collections.Generic.List<Point3d> expandedLocations, Point3d location)
      {
        var tolerance = _maxSearchDistance;
        foreach (var expandedLocation in expandedLocations)
        {
          if (expandedLocation.DistanceTo(location) <= tolerance)
            return true;
        }
        return false;
      }

      /// <summary>
      /// First come wins: returns false if any placed dot is within tolerance, which with a
      /// tolerance of 0 still rejects an exact repeat; otherwise records the location and returns
      /// true.
      /// </summary>
      private static bool ClaimDotLocation(
        System.Collections.Generic.List<Point3d> placedDotLocations,
        Point3d location,
        double tolerance)
      {
        foreach (var placed in placedDotLocations)
        {
          if (placed.DistanceTo(location) <= tolerance)
            return false;
        }
        placedDotLocations.Add(location);
        return true;
      }

      /// <summary>
      /// touchesAtEnd true means the segment reaches the joint at its end, so its end tangent
      /// already points into the joint; otherwise the start tangent is negated.
      /// </summary>
      private static Vector3d IncomingTangent(Curve segment, bool touchesAtEnd)
      {
        var domain = segment.Domain;
        return touchesAtEnd
          ? segment.TangentAt(domain.T1)
          : -segment.TangentAt(domain.T0);
      }

      /// <summary>
      /// Mirror of IncomingTangent: the result points away from the joint along the segment.
      /// </summary>
      private static Vector3d OutgoingTangent(Curve segment, bool touchesAtEnd)
      {
        var domain = segment.Domain;
        return touchesAtEnd
          ? -segment.TangentAt(domain.T1)
          : segment.TangentAt(domain.T0);
      }

      /// <summary>
      /// Curvature vectors do not depend on curve direction, so no sign flip is needed here, unlike
      /// for the tangents.
      /// </summary>
      private static Vector3d CurvatureAtEnd(Curve segment, bool touchesAtEnd)
      {
        var domain = segment.Domain;
        return segment.CurvatureAt(touchesAtEnd ? domain.T1 : domain.T0);
      }

      // One clickable dot per join. Collapsed it is the G-continuity class; clicking
      // expands it in place to extra detail.
      private sealed class ContinuityDot : TextDotUserInterfaceObject
      {
        private readonly string _collapsedText;
        private readonly string _expandedText;
        private readonly RhinoDoc _doc;
        private readonly System.Func<bool> _isDragActive;
        /// <summary>
        /// Flipped by clicks; Rebuild reads it through IsExpanded to carry the state across
        /// rebuilds.
        /// </summary>
        private bool _expanded;

        public Point3d Location { get; }

        /// <summary>
        /// Background and border share the class color, with black text; the collapsed text shows
        /// first.
        /// </summary>
        public ContinuityDot(RhinoDoc doc, Point3d location, string collapsedText, string expandedText, Color color, int textHeight, System.Func<bool> isDragActive)
          : base(location, collapsedText)
        {
          _doc = doc;
          Location = location;
          _collapsedText = collapsedText;
          _expandedText = expandedText;
          _isDragActive = isDragActive;
          DotBackgroundColor = color;
          DotBorderColor = color;
          TextColor = Color.Black;
          TextHeight = textHeight;
        }

        public bool IsExpanded => _expanded;

        public void SetExpanded(bool expanded)
        {
          _expanded = expanded;
          Text = _expanded ? _expandedText : _collapsedText;
        }

        // While a tracked curve is being dragged the dot does not react to the mouse.
        protected override bool IsMouseOver(MouseState mouse)
        {
          if (_isDragActive != null && _isDragActive())
            return false;
          return base.IsMouseOver(mouse);
        }

        /// <summary>
        /// Each click switches between collapsed and expanded text and redraws so the new text
        /// appears.
        /// </summary>
        protected override void OnMouseDown(MouseState mouse)
        {
          SetExpanded(!_expanded);
          _doc.Views.Redraw();
        }
      }

      // Refreshes the analysis on redraws, so the dots follow control points while
      // they are being dragged.
      private sealed class LiveDragConduit : Rhino.Display.DisplayConduit
      {
        private readonly ContinuityDialog _owner;

        public LiveDragConduit(ContinuityDialog owner)
        {
          _owner = owner;
        }

        /// <summary>
        /// Runs on each foreground draw of any viewport; the owner filters by document and
        /// throttles the rebuilds.
        /// </summary>
        protected override void DrawForeground(Rhino.Display.DrawEventArgs e)
        {
          _owner.OnLiveDragConduitDraw(e.RhinoDoc);
        }
      }
    }
  }
}
