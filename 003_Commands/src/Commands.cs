/*
 * Hidden developer commands, each testing one Rhino feature when run: view UI objects (a labeled
 * rotation grip, a button and a slider), a native signed-distance callback, the panel snapping
 * setting, hatch, annotation, linetype and section attributes, and dumping built-in image
 * resources to desktop folders. Commands share no state; most pick objects with RhinoGet, change
 * attributes, call CommitChanges and redraw the views. LabeledGrip keeps a message that is set
 * when its double-click text box closes and drawn on the next redraw. SignedDistancePrototype
 * keeps static state for one native call at a time: a pinned delegate, its function pointer and a
 * serial-number-to-instance dictionary that the callback reads.
 */
using System.Runtime.InteropServices;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using System.ComponentModel;
using Rhino.Display;

namespace Commands
{
    namespace Commands
    {
        namespace Developer
        {
#pragma warning disable 1591

            /// <summary>
            /// Rotation grip that draws a reference line and point, and a text label above the grip
            /// once the user has typed one through a double-click text box.
            /// </summary>
            class LabeledGrip : RotationGripUserInterfaceObject
            {
                /// <summary>
                /// Stays null until Tb_Closing runs, so OnDraw draws no label before the first
                /// edit.
                /// </summary>
                string _message;
                /// <summary>
                /// The grip plane sits at (1,2,3) with a Z-axis normal, the same point OnDraw
                /// connects to the origin.
                /// </summary>
                public LabeledGrip()
                : base(new Plane(new Point3d(1, 2, 3), Vector3d.ZAxis), 40)
                {
                  GripShape = default(GripUserInterfaceObjectShape);
                  GripRadius = 3f;
                  GripColor = Color.Aquamarine;
                  // The property takes radians, so 45 degrees becomes about 0.785.
                  GripShapeRotationRadians = (float)RhinoMath.ToRadians(45);
                }

                protected override void OnDrag(Point3d newLocation, MouseState mouse)
                {
                  // Adds nothing to the base drag behavior.
                  base.OnDrag(newLocation, mouse);
                }

                protected override void OnDraw(Rhino.Display.DrawEventArgs args)
                {
                  // Drawn before base.OnDraw, so the grip itself is drawn after the line and
                  // point.
                  args.Display.DrawLine(Point3d.Origin, new Point3d(1, 2, 3), Color.Red);
                  args.Display.DrawPoint(new Point3d(1, 2, 3));

                  base.OnDraw(args);

                  // Labels that are null, empty or only whitespace are not drawn.
                  if (false == string.IsNullOrWhiteSpace(_message))
                  {
                    // Converts the grip's world location to screen pixels, which the 2D text and
                    // rectangle calls need.
                    var xform = args.Display.Viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
                    var location = GripLocation;
                    location.Transform(xform);
                    // Text height scales with the display, e.g. 12 * 1.5 = 18 pixels at 150%
                    // scaling.
                    int height = (int)(12f * args.Display.DpiScale);
                    var pt = new Point2d(location.X, location.Y);
                    // Measured at the origin only to get the text size; the box is moved to the
                    // label position below.
                    var bb = args.Display.Measure2dText(_message, new Point2d(0, 0), false, 0, height, "Arial");
                    // Rebuilds the box with the measured Bottom as its top edge and Top as its
                    // bottom edge, so Height comes out as Top minus Bottom.
                    bb = Rectangle.FromLTRB(bb.Left, bb.Bottom, bb.Right, bb.Top);
                    // Screen Y grows downward, so subtracting moves the label up; for an
                    // 18-pixel-tall box the text sits 36 pixels above the grip.
                    pt.Y -= (bb.Height * 2);
                    // The box now starts at the same point the text is drawn at.
                    bb.Offset((int)pt.X, (int)pt.Y);
                    float _border_around_text = 3 * args.Display.DpiScale;
                    // Inflate grows every side by the border, so width and height each grow by
                    // twice the border, e.g. 6 pixels at 100% scaling.
                    bb.Inflate((int)_border_around_text, (int)_border_around_text);
                    // DrawRoundedRectangle takes a center point, not a corner.
                    var center = new PointF(bb.Left + bb.Width * .5f, bb.Top + bb.Height * .5f);
                    // Alpha 100 of 255 leaves the white fill partly see-through.
                    var fill_color = Color.FromArgb(100, Color.White);
                    args.Display.DrawRoundedRectangle(center, bb.Width, bb.Height, _border_around_text, Color.Gray, 1f, fill_color);
                    // Drawn after the rectangle so the text lies over the fill.
                    args.Display.Draw2dText(_message, Color.Black, pt, false, height);
                  }
                }

                protected override void OnMouseDoubleClick(MouseState mouse)
                {
                  // Opens the text box at the grip's location in the clicked viewport, owned by
                  // that document's main window.
                  var dlg = new DoubleClickTextBox(RhinoEtoApp.MainWindowForDocument(mouse.View.Document), mouse.View.ActiveViewport, GripLocation);
                  // The typed text is read in Tb_Closing, not here.
                  dlg.Closing += Tb_Closing;

                  dlg.Show();

                  base.OnMouseDoubleClick(mouse);
                }

                /// <summary>
                /// Stores the text box contents as the label and redraws the active document's
                /// views so OnDraw shows it.
                /// </summary>
                private void Tb_Closing(object sender, CancelEventArgs e)
                {
                  var tb = (Rhino.UI.Controls.DoubleClickTextBox)sender;
                  _message = tb.Text;
                  RhinoDoc.ActiveDoc.Views.Redraw();
                }
            }


            /// <summary>
            /// Toggles a set of view UI objects grouped under this command's Id: the first run adds
            /// them, the next run removes them.
            /// </summary>
            [CommandStyle(Style.Hidden)]
            public class TestUserInterfaceObject : Command
            {
                public override string EnglishName => "TestUserInterfaceObjects";
                
                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {
                  // RemoveByGroupId returns how many objects it removed; zero means none were
                  // present, so they are added, otherwise this call has already removed them.
                  if (0 == doc.ViewUserInterface.RemoveByGroupId(Id))
                  {
                    var grip = new LabeledGrip();
                    doc.ViewUserInterface.Add(grip, Id);

                    var new_ui_button = new UserInterfaceButton();
                    new_ui_button.Text = "Hello";
                    new_ui_button.Location = new System.Drawing.Point(10, 100);
                    // Both controls use left and bottom alignment; the slider sits 40 units
                    // further along Y than the button.
                    new_ui_button.HorizontalAlignment = ControlHorizontalAlignment.Left;
                    new_ui_button.VerticalAlignment = ControlVerticalAlignment.Bottom;
                    doc.ViewUserInterface.Add(new_ui_button, Id);

                    var new_ui_slider = new UserInterfaceSlider();
                    new_ui_slider.Location = new System.Drawing.Point(10, 140);
                    new_ui_slider.HorizontalAlignment = ControlHorizontalAlignment.Left;
                    new_ui_slider.VerticalAlignment = ControlVerticalAlignment.Bottom;
                    // Integer slider from 0 to 10 starting at 0; DigitPrecision 0 shows no
                    // decimals.
                    new_ui_slider.Range = new Interval(0, 10);
                    new_ui_slider.Value = 0;
                    new_ui_slider.DigitPrecision = 0;
                    doc.ViewUserInterface.Add(new_ui_slider, Id);
                  }
                  // Redraws on both paths so added objects appear and removed ones disappear.
                  doc.Views.Redraw();
                  return Result.Success;
                }
#pragma warning restore 1591
            }

            /// <summary>
            /// Subclasses supply Distance; CallSignedDistancePrototype hands native code a serial
            /// number and a callback pointer, and each callback with that serial is routed to the
            /// subclass's Distance.
            /// </summary>
            abstract class SignedDistancePrototype
            {
                /// <summary>
                /// The signature must match the native callback: a serial number and x, y, z
                /// coordinates returning a distance.
                /// </summary>
                private delegate double SIGNEDDISTANCEEVALUATORPROC(uint serialNumber, double x, double y, double z);
                /// <summary>
                /// A static readonly delegate stays reachable for the life of the type, so the
                /// function pointer taken from it keeps pointing at live code.
                /// </summary>
                private static readonly SIGNEDDISTANCEEVALUATORPROC g_signed_distance_callback = SignedDistanceCallbackHelper;
                [DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
                private static extern double RHC_SignedDistancePrototype(uint callbackSerialNumber, IntPtr callbackProc);

                public abstract double Distance(Point3d point);

                /// <summary>
                /// Allocated on the first call; IsAllocated is the flag that the pointer below is
                /// ready.
                /// </summary>
                private static GCHandle _signedDistanceCallbackHandle;
                private static IntPtr _signedDistanceCallbackFunctionPointer = IntPtr.Zero;
                /// <summary>
                /// Holds each instance only while its native call is running.
                /// </summary>
                static Dictionary<uint, SignedDistancePrototype> _dict = new Dictionary<uint, SignedDistancePrototype>();
                /// <summary>
                /// Pre-incremented before use, so the first serial handed out is 2.
                /// </summary>
                static uint _nextSerialNumber = 1;


                /// <summary>
                /// Looks up the instance for the serial and evaluates it at (x, y, z); a missing
                /// serial or an exception from Distance is reported and 0.0 is returned, so no
                /// exception crosses into native code.
                /// </summary>
                private static double SignedDistanceCallbackHelper(uint serialNumber, double x, double y, double z)
                {
                    try
                    {
                        var t = _dict[serialNumber];
                        return t.Distance(new Point3d(x, y, z));
                    }
                    catch (Exception exception)
                    {
                        Rhino.Runtime.HostUtils.ExceptionReport(exception);
                    }
                    return 0.0;
                }

                public static double CallSignedDistancePrototype(SignedDistancePrototype func)
                {
                    // Pins the delegate and takes its pointer once; later calls reuse both.
                    if (false == _signedDistanceCallbackHandle.IsAllocated)
                    {
                        _signedDistanceCallbackHandle = GCHandle.Alloc(g_signed_distance_callback);
                        _signedDistanceCallbackFunctionPointer = Marshal.GetFunctionPointerForDelegate(g_signed_distance_callback);
                    }

                    // Each call gets a new serial, so calls made from inside a Distance get their
                    // own entries.
                    var serialNumber = ++_nextSerialNumber;
                    _dict[serialNumber] = func;
                    // The entry is removed once the native call returns; a callback arriving
                    // afterwards with this serial would hit the catch and get 0.0.
                    double rc = RHC_SignedDistancePrototype(serialNumber, _signedDistanceCallbackFunctionPointer);
                    _dict.Remove(serialNumber);
                    return rc;
                }
            }

            /// <summary>
            /// Prototype command
            /// </summary>
            [CommandStyle(Style.Hidden)]
            public class TestSdfCallback : Command
            {
                public override string EnglishName => "TestSdfCallback";

                // ReSharper disable once ParameterHidesMember
                protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
                {
                    // The returned value is discarded.
                    SignedDistancePrototype.CallSignedDistancePrototype(new MySdf());
                    return Result.Success;
                }

                /// <summary>
                /// SPublic constructor
                /// </summary>
                public TestSdfCallback()
                {
                }

                /// <summary>
                /// Distance from the world origin, e.g. (3, 4, 0) gives 5; it is never negative.
                /// </summary>
                class MySdf : SignedDistancePrototype
                {
                    public override double Distance(Point3d point)
                    {
                        var v = new Vector3d(point.X, point.Y, point.Z);
                        return v.Length;
                    }
                }
            }

            [CommandStyle(Style.Hidden)]
            public class TestPanelSnap : Command
            {
                public override string EnglishName => "TestPanelSnap";

                protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
                {
                    // Reads the stored mode, 0 when the setting is absent.
                    int current_mode = PersistentSettings.RhinoAppSettings.GetInteger("PanelSnappingMode", 0);
                    using (var go = new GetOption())
                    {
                        go.AddOption("None");
                        int locking_idx = go.AddOption("HardOption");
                        // Option indexes are kept to map the picked option back to a mode number.
                        int snapping_idx = go.AddOption("SoftSnap");

                        go.SetCommandPrompt("Panel snap mode");
                        var strings = new[] { "None", "Hard", "Soft" };
                        // The stored mode indexes these three labels, so it is expected to be 0, 1
                        // or 2 as written by this command.
                        go.SetCommandPromptDefault(strings[current_mode]);
                        go.Get();
                        // A cancelled prompt leaves the stored setting unchanged.
                        if (go.CommandResult() == Result.Success)
                        {
                            // The "None" option, and any option not matched below, keeps mode 0;
                            // Hard maps to 1, Soft to 2.
                            int option = go.OptionIndex();
                            int new_mode = 0;
                            if (option == locking_idx)
                                new_mode = 1;
                            if (option == snapping_idx)
                                new_mode = 2;
                            PersistentSettings.RhinoAppSettings.SetInteger("PanelSnappingMode", new_mode);
                        }
                    }

                    return Result.Success;
                }
            }

            [CommandStyle(Style.Hidden)]
            public class TestHatchBoundaryColor : Command
            {
                public override string EnglishName => "TestHatchBoundaryColor";


                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {
                    // Only a single hatch can be picked; a cancel or failure returns that result
                    // unchanged.
                    var rc = RhinoGet.GetOneObject("pick object", false, ObjectType.Hatch, out var og);
                    if (rc != Result.Success)
                    {
                        return rc;
                    }

                    // Attribute edits on the object apply only once CommitChanges is called below.
                    var hatch = og.Object();
                    
                    hatch.Attributes.HatchBoundaryColor= Color.Aqua;
                    // Boundary plot weight of 1.0 millimeter.
                    hatch.Attributes.HatchBoundaryPlotWeightMillimeters = 1.0;
                    hatch.CommitChanges();
                    doc.Views.Redraw();
                    return Result.Success;
                }
            }


            [CommandStyle(Style.Hidden)]
            public class TestDumpSvgs : Command
            {
                public override string EnglishName => "TestDumpSvgs";


                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {
                  // Keys are resource ids; the first item of each value is used as the output file
                  // name.
                  var map = ImageResources.ImageIdMap;
                  var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "rhino_svgs");
                  // The folder is created once; files already in it with the same names are
                  // overwritten.
                  if (!Directory.Exists(folder))
                    Directory.CreateDirectory(folder);
                  foreach (var pair in map)
                  {
                    var name = pair.Value.Item1;
                    
                    var svg_text = ImageResources.SvgFromResourceId(pair.Key, false);

                    File.WriteAllText(Path.Combine(folder, name), svg_text);
                  }
                  return Result.Success;
                }
            }

            [CommandStyle(Style.Hidden)]
            public class TestDumpBitmaps : Command
            {
                public override string EnglishName => "TestDumpBitmaps";


                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {
                  var width = 24;
                  // Default 24; the value must be between 1 and 100 and is used for both width and
                  // height.
                  var rc = RhinoGet.GetInteger("Image Width", true, ref width, 1, 100);
                  if (rc != Result.Success)
                    return rc;

                  var map = ImageResources.ImageIdMap;
                  // One folder per size, e.g. rhino_bitmaps_24.
                  var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), $"rhino_bitmaps_{width}");
                  if (!Directory.Exists(folder))
                    Directory.CreateDirectory(folder);
                  foreach (var pair in map)
                  {
                    var name = pair.Value.Item1;
                    var id = pair.Key;

                    var svg_text = ImageResources.SvgFromResourceId(id, false);

                    var bitmap = ImageResources.CreateBitmap(id, width, width, false);
                    // Resources that yield no bitmap are skipped.
                    if (null != bitmap)
                    {
                      var save_path = Path.Combine(folder, name);
                      // Replaces every ".svg" in the whole path, not only the extension.
                      save_path = save_path.Replace(".svg", ".bmp");
                      bitmap.Save(save_path);
                    }
                  }
                  return Result.Success;
                }
            }

            [CommandStyle(Style.Hidden)]
            public class TestSectionOnlyViewport : Command
            {
                public override string EnglishName => "TestSectionOnlyViewport";

                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {
                    // With no active view nothing changes and the command still succeeds.
                    var view = doc.Views.ActiveView;
                    if (null != view)
                    {
                        var vp = view.ActiveViewport;
                        var info = new ViewInfo(vp);
                        // ClipAndSection switches to SectionOnly; any other behavior switches to
                        // ClipAndSection, so repeated runs alternate.
                        if( info.SectionBehavior == ViewSectionBehavior.ClipAndSection )
                        {
                            info.SectionBehavior = ViewSectionBehavior.SectionOnly;
                        }
                        else
                        {
                            info.SectionBehavior = ViewSectionBehavior.ClipAndSection;
                        }
                        // The edited copy has no effect until pushed back to the viewport.
                        vp.PushViewInfo(info, false);
                        doc.Views.Redraw();
                    }

                    return Result.Success;
                }
            }


            [CommandStyle(Style.Hidden)]
            public class TestHatchAttributesV8 : Command
            {
              public override string EnglishName => "TestHatchAttributesV8";


              protected override Result RunCommand(RhinoDoc doc, RunMode mode)
              {
                var rc = RhinoGet.GetMultipleObjects("Select Hatches", false, ObjectType.Hatch, out var objects);
                if (rc != Result.Success)
                  return rc;

                // Loops until Get returns anything but an option, such as Enter or Escape, so
                // several edits can be made in one run.
                var go = new GetOption();
                go.SetCommandPrompt("Options");
                int background_fill_option = go.AddOption("BackgroundFill");
                // The toggle starts at "No" and is updated by GetOption each time it is picked.
                var boundaryvisible = new OptionToggle(false, "No", "Yes");
                int boundary_visible_option = go.AddOptionToggle("BoundaryVisible", ref boundaryvisible);
                int clear_fill_option = go.AddOption("ClearBackgroundFill");

                while (go.Get() == GetResult.Option)
                {
                  int picked = go.OptionIndex();

                  // Both fill options share one block: for ClearBackgroundFill the color prompt is
                  // skipped by short-circuit and Color.Empty is written.
                  if (background_fill_option == picked || clear_fill_option == picked)
                  {
                    var color = System.Drawing.Color.Empty;
                    // For BackgroundFill, a cancelled color prompt leaves every hatch unchanged.
                    if (clear_fill_option == picked || RhinoGet.GetColor("Fill Color", false, ref color) == Result.Success)
                    {
                      foreach (var objref in objects)
                      {
                        var obj = objref.Object();
                        obj.Attributes.HatchBackgroundFillColor = color;
                        obj.CommitChanges();
                      }
                    }
                  }

                  if (boundary_visible_option == picked)
                  {
                    // Reads the toggle after GetOption has flipped it for this pick.
                    var visible = boundaryvisible.CurrentValue;
                    foreach (var objref in objects)
                    {
                      var obj = objref.Object();
                      obj.Attributes.HatchBoundaryVisible = visible;
                      obj.CommitChanges();
                    }
                  }

                  // Redraws after each pick so changes show while the prompt stays open.
                  doc.Views.Redraw();
                }
                return Result.Success;
              }
            }


            [CommandStyle(Style.Hidden)]
            public class TestCapsuleFrame : Command
            {
              public override string EnglishName => "TestCapsuleFrame";

              protected override Result RunCommand(RhinoDoc doc, RunMode mode)
              {
                var rc = RhinoGet.GetMultipleObjects("Select text or leader", false, ObjectType.Annotation, out var objrefs);
                if (rc != Result.Success)
                  return rc;

                for(int i=0; i<objrefs.Length; i++)
                {
                  var objref = objrefs[i];
                  // Objects whose geometry is not an AnnotationBase are skipped.
                  var annotation = objref.Geometry() as AnnotationBase;
                  if (null != annotation)
                  {
                    // Only leaders and text entities are passed to Replace below; other annotation
                    // kinds get this change on their geometry but are not replaced.
                    annotation.MaskFrame = DimensionStyle.MaskFrame.CapsuleFrame;
                    var leader = annotation as Leader;
                    if (null != leader)
                      doc.Objects.Replace(objref, leader);
                    var text = annotation as TextEntity;
                    if (null != text)
                      doc.Objects.Replace(objref, text);
                  }
                  // Each reference is disposed after use, whether or not it was replaced.
                  objref.Dispose();
                }
                doc.Views.Redraw();
                return Result.Success;
              }
            }


            [CommandStyle(Style.Hidden)]
            public class TestObjectLinetypeScale : Command
            {
              public override string EnglishName => "TestObjectLinetypeScale";

              protected override Result RunCommand(RhinoDoc doc, RunMode mode)
              {
                // Any object type except clip planes, by masking that flag out.
                var rc = RhinoGet.GetMultipleObjects("Select objects", false, ObjectType.AnyObject & ~ObjectType.ClipPlane, out var objrefs);
                if (rc != Result.Success)
                  return rc;

                double scale = 1.0;
                // Defaults to 1.0.
                rc = RhinoGet.GetNumber("Scale", true, ref scale);
                if (rc != Result.Success)
                  return rc;

                foreach (var objref in objrefs)
                {
                  var rhobj = objref.Object();
                  // Sets each object's own linetype pattern scale.
                  rhobj.Attributes.LinetypePatternScale = scale;
                  rhobj.CommitChanges();
                }
                doc.Views.Redraw();
                return Result.Success;
              }
            }

            [CommandStyle(Style.Hidden)]
            public class TestSectionsV8 : Command
            {
                public override string EnglishName => "TestSectionsV8";

                protected override Result RunCommand(RhinoDoc doc, RunMode mode)
                {

                  var rc = RhinoGet.GetMultipleObjects("Select objects", false,
                    ObjectType.Brep | ObjectType.Mesh | ObjectType.SubD | ObjectType.ClipPlane | ObjectType.Extrusion, out var objrefs);
                  if (rc == Result.Success)
                  {
                    foreach(var obref in objrefs)
                    {
                      var obj = obref.Object();
                      // Makes the object use its own section attributes, which the custom style
                      // below supplies.
                      obj.Attributes.SectionAttributesSource = ObjectSectionAttributesSource.FromObject;
                      // Null means the object has no custom style yet, so a new default one is
                      // edited.
                      var style = obj.Attributes.GetCustomSectionStyle();
                      if (null == style)
                        style = new SectionStyle();

                      // Swaps the fill rule each run: ClosedCurves becomes SolidObjects, anything
                      // else becomes ClosedCurves.
                      if (style.SectionFillRule == ObjectSectionFillRule.ClosedCurves)
                        style.SectionFillRule = ObjectSectionFillRule.SolidObjects;
                      else
                        style.SectionFillRule = ObjectSectionFillRule.ClosedCurves;

                      // Uses the default Hatch1 pattern at scale 3.0.
                      style.HatchIndex = HatchPattern.Defaults.Hatch1.Index;
                      style.HatchScale = 3.0;
                      // The style is written back to the attributes, then committed to the
                      // document.
                      obj.Attributes.SetCustomSectionStyle(style);
                      obj.CommitChanges();
                    }

                    // Clears the selection before redrawing.
                    doc.Objects.UnselectAll();
                    doc.Views.Redraw();
                  }

                  return Result.Success;
                }
            }


#pragma warning restore 1591
        }
    }
}
