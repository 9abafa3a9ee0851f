/*
 * Runs a hidden text command that gathers text settings through an Eto dialog (interactive) or a
 * command-line loop (scripted), wraps the text when needed, lets the user pick a location and adds
 * a TextEntity to the document. The command instance keeps the text entity, rotation and last
 * overridden height in fields, so each run starts from what the previous successful run left.
 * RunCommand builds a TextV9ViewModel around the entity, RunInteractive or RunScript fills it,
 * PositionText picks the placement plane, and any run that does not succeed puts back the
 * document's current dimension style if it changed. AddTextObjectResultsToDoc turns a text entity
 * into curves, surfaces, polysurfaces or extrusions, and the nested PositionObjects lets the user
 * drag a preview of them to a point.
 */
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using System.Collections.Generic;
using Commands.UI;
using Rhino.Geometry;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;
using Rhino.Input;
using Rhino.Input.Custom;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Display;
using Rhino.UI.Controls;
using Rhino.UI.Annotations;

namespace Commands.Commands
{
  /// <summary>
  /// Marked with the hidden command style; it is started by its English name TestTextV9.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TextV9Command : Rhino.Commands.Command
  {
    /// <summary>
    /// Created lazily on the first run and reused on later runs, so the same entity, carrying
    /// whatever the previous run set on it, is handed to each new view model.
    /// </summary>
    private TextEntity m_text_entity = null;
    /// <summary>
    /// Rotation in degrees, written back only after a run gets past the dialog or script and
    /// resolves a dimension style; the next run seeds the model's TextRotationDegrees with it.
    /// </summary>
    private double m_text_rotation = 0;
    /// <summary>
    /// Zero means no remembered height. It is set only after a successful placement: to the model's
    /// TextHeight when the model reports the height as overridden, otherwise back to 0.
    /// </summary>
    private double m_last_text_height = 0;

    /// <summary>
    /// Name typed at the command line to start this command.
    /// </summary>
    public override string EnglishName => "TestTextV9";

    /// <summary>
    /// Drives one run: sets up the model, collects input, wraps, places and adds the text. Every
    /// exit that is not Success puts back the current dimension style index captured at the start
    /// if it changed.
    /// </summary>
    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Records a start event for this command with Rhino's analytics.
      RhinoAnalytics.Instance.Add($"command: TestTextV9", "start");

      // Determine construction plane. If in a view use that plane, otherwise
      // World XY is assumed.
      RhinoView view = doc.Views.ActiveView;
      // Default placement plane; PositionText may replace it by reference.
      Plane plane = Plane.WorldXY;
      if (null != view)
        plane = view.ActiveViewport.ConstructionPlane();

      // Saved so the early-return paths can restore the document's current dimension style if the
      // dialog or script changed it.
      int old_dimstyle_index = doc.DimStyles.CurrentIndex;
      DimensionStyle current_dimension_style = doc.DimStyles.Current;
      // When the current style's font quartet is not installed, the style object just fetched gets
      // the default Rhino font, so the dialog and the created text use a font that exists.
      if (!Rhino.UI.Annotations.Functions.QuartetNameIsInstalled(current_dimension_style.Font.QuartetName))
      {
        current_dimension_style.Font = Rhino.UI.Annotations.Functions.DefaultRhinoFont;
      }

      double text_rotation = RhinoMath.ToRadians(m_text_rotation);

      // Only the first run creates the entity, with no text runs and the current style.
      if (null == m_text_entity)
        m_text_entity = TextEntity.CreateWithTextRuns(null, current_dimension_style);
      // The entity is edited on world XY; the picked plane is applied only after PositionText
      // succeeds.
      m_text_entity.Plane = Plane.WorldXY;

      TextV9ViewModel model = new TextV9ViewModel(0, doc, m_text_entity, current_dimension_style);
      model.TextRotationDegrees = m_text_rotation;

      // A remembered positive height is pushed back into the model; 0 leaves the model's own
      // height.
      if (m_last_text_height > 0)
        model.TextHeight = m_last_text_height;

      // Scripted runs use the command-line option loop, all others the modal dialog.
      Rhino.Commands.Result rc = (mode == RunMode.Scripted) ? RunScript(model, doc) : RunInteractive(model);

      // Cancel, failure or nothing entered: restore the style and stop before any wrapping or
      // placement.
      if (rc != Rhino.Commands.Result.Success)
      {
        if (old_dimstyle_index != doc.DimStyles.CurrentIndex)
          doc.DimStyles.SetCurrent(old_dimstyle_index, true);
        return rc;
      }

      // Wraps only when the wrap width is narrower than the unwrapped text. Example: text 120
      // units wide and wrap width 80 gives wrapped text with FormatWidth 80; a wrap width of 150
      // leaves the entity unchanged, including any wrap it already had.
      double modelWidth = m_text_entity.TextModelWidth;
      if (model.WrapWidth < modelWidth)
      {
        m_text_entity.TextIsWrapped = true;
        m_text_entity.FormatWidth = model.WrapWidth;
        m_text_entity.WrapText();
      }

      // the user might have turned on wrap text in the Text interface.  To check this, we grab
      // the dimension style that contains those properties.   This dimstyle is not neccesarrily
      // the parent dimstyle that was chosen in the window however.
      current_dimension_style = m_text_entity.GetDimensionStyle(model.ParentDimensionStyle);
      // No style can be resolved for the entity, so nothing is placed; restore the style and
      // report Nothing.
      if (null == current_dimension_style)
      {
        if (old_dimstyle_index != doc.DimStyles.CurrentIndex)
          doc.DimStyles.SetCurrent(old_dimstyle_index, true);
        return Rhino.Commands.Result.Nothing;
      }

      // Kept for the next run, in degrees, as the model returned it.
      m_text_rotation = model.TextRotationDegrees;

      // Interactive point pick; on Success plane holds the picked plane with its origin at the
      // picked point.
      rc = PositionText(doc, ref plane, m_text_entity, current_dimension_style);
      if (rc == Rhino.Commands.Result.Success)
      {
        // The entity moves from world XY onto the picked plane before it is added.
        m_text_entity.Plane = plane;
        doc.Objects.AddText(m_text_entity);
      }

      if (rc == Rhino.Commands.Result.Success)
      {
        // Height is remembered only if the user overrode it, so later runs otherwise follow the
        // style's height.
        if (model.IsTextHeightOverridden)
          m_last_text_height = model.TextHeight;
        else
          m_last_text_height = 0;
      }

      // A cancelled or failed pick also restores the previously current style.
      if (rc != Rhino.Commands.Result.Success)
      {
        if (old_dimstyle_index != doc.DimStyles.CurrentIndex)
          doc.DimStyles.SetCurrent(old_dimstyle_index, true);
      }

      // Redraws on every path that reaches here, whether or not text was added.
      doc.Views.Redraw();
      return rc;
    }

    // Create Curves, Surfaces, or PolySurfaces from Text.
    // Returns values defined in Rhino.Commands.Result enum.
    private Rhino.Commands.Result AddTextObjectResultsToDoc(RhinoDoc doc, int textObjectType, ref RTextViewModel model, TextEntity text, DimensionStyle dimstyle)
    {
      // All option values are read from the model before the null check, so a null text still
      // returns Failure without touching the document.
      bool b_single_stroke_font = model.TextObjectAllowSingleStroke;
      bool b_group_output = model.TextObjectGrouping;
      bool b_glyph_group_output = model.TextObjectGlyphGrouping;
      bool b_use_text_center_for_placement = model.TextObjectUseTextCenterToPosition;
      bool b_lower_case_as_small_caps = model.TextObjectMakeSmallCaps;
      // The model stores the small-caps scale as a percentage. Example: 70 with small caps on
      // gives 0.7; with small caps off the factor is 1.0 whatever the stored value.
      double small_caps_scale = model.TextObjectMakeSmallCaps ? model.TextObjectSmallCapsScale / 100 : 1.0;
      double thickness = model.TextObjectThickness;
      // Extra spacing applies only when AddSpacing is on; otherwise 0.0 is passed to every
      // generator below.
      double added_spacing = model.TextObjectAddSpacing ? model.TextObjectSpacing : 0.0;

      if (null == text)
        return Rhino.Commands.Result.Failure;

      // -1 stands for no whole-text group; when grouping is on a group named after the plain text
      // is created and every output piece joins it.
      int nTextGroupIndex = -1;
      if (b_group_output)
        nTextGroupIndex = doc.Groups.Add(text.PlainText);

      // Base attributes; each output piece gets its own duplicate so group memberships and user
      // strings added for one piece do not reach the others.
      ObjectAttributes att = doc.CreateDefaultAttributes();

      // These settings change the dimension style object passed in, which the caller also holds.
      dimstyle.DrawForward = false;
      dimstyle.UseKerning = model.TextObjectUseKerning;

      // These strings are stored as user strings on every created object. The height uses the
      // current culture's ToString, so 2.5 may be stored as "2.5" or "2,5".
      string textString = model.PlainTextWithFields;
      string fontName = model.SelectedFontQuartetName;
      string sizeString = model.TextHeight.ToString();
      string boldString = model.FontIsBold ? "Yes" : "No";
      string italicString = model.FontIsItalic ? "Yes" : "No";

      // Stays Failure unless the point pick below reports Success.
      Rhino.Commands.Result res = Rhino.Commands.Result.Failure;

      // textObjectType selects the output: 0 curves, 1 surfaces, 2 polysurfaces, 3 extrusions; any
      // other value returns Failure.
      if (textObjectType == 0)
      {
        // These curves feed the PositionObjects preview and bounding box; they are also the output
        // when no grouping is requested.
        Curve[] curves = text.CreateCurves(dimstyle, b_single_stroke_font, b_lower_case_as_small_caps, small_caps_scale, added_spacing);
        using (var posObj = new PositionObjects(text.Plane.Origin, curves, null, null, b_use_text_center_for_placement))
        {
          Transform xform;
          // Blocks for the placement pick; xform maps the generated geometry onto the picked point
          // and stays Identity unless res is Success.
          res = posObj.GetTransform(out xform);

          List<Curve[]> grouped_curves_list = new List<Curve[]>();
          // With no grouping the whole set is one entry; otherwise the text is generated again
          // already split into groups, and those new arrays are what get transformed and added.
          if (!b_group_output && !b_glyph_group_output)
            grouped_curves_list.Add(curves);
          else
            grouped_curves_list = text.CreateCurvesGrouped(dimstyle, b_single_stroke_font, b_lower_case_as_small_caps, small_caps_scale, added_spacing);

          // One iteration per group; all pieces in a group share one attribute copy.
          for (int i = 0; i < grouped_curves_list.Count; i++)
          {
            using (ObjectAttributes tempo = att.Duplicate())
            {
              curves = grouped_curves_list[i];
              // A per-glyph group is made only for pieces with more than one curve. When the group
              // count equals the plain-text length each group is named by its character, otherwise
              // by its index; "AB" in two groups gives groups "A" and "B".
              if (b_glyph_group_output && 1 < curves.Length)
              {
                if (grouped_curves_list.Count == text.PlainText.Length)
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{text.PlainText[i]}")));
                else
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{i}")));
              }

              // A piece can belong to both its glyph group and the whole-text group.
              if (b_group_output)
                tempo.AddToGroup(nTextGroupIndex);

              tempo.SetUserString("TextObject_String", textString);
              tempo.SetUserString("TextObject_Font", fontName);
              tempo.SetUserString("TextObject_Height", sizeString);
              tempo.SetUserString("TextObject_Bold", boldString);
              tempo.SetUserString("TextObject_Italic", italicString);

              int count = curves.Length;
              // Geometry is transformed in place and added only after a successful pick.
              if (res == Rhino.Commands.Result.Success)
              {
                for (int j = 0; j < count; j++)
                {
                  curves[j].Transform(xform);
                  doc.Objects.AddCurve(curves[j], tempo);
                }
              }
            }
          }
        }

        return res;
      }
      else if (1 == textObjectType)
      {
        // Same flow as the curve branch using surfaces; the grouped call takes the small-caps
        // scale and spacing.
        Brep[] breps = text.CreateSurfaces(dimstyle, b_lower_case_as_small_caps, small_caps_scale, added_spacing);
        using (var posObj = new PositionObjects(text.Plane.Origin, null, breps, null, b_use_text_center_for_placement))
        {
          Transform xform;
          res = posObj.GetTransform(out xform);

          List<Brep[]> grouped_surface_list = new List<Brep[]>();
          if (!b_group_output && !b_glyph_group_output)
            grouped_surface_list.Add(breps);
          else
            grouped_surface_list = text.CreateSurfacesGrouped(dimstyle, small_caps_scale, added_spacing);

          for (int i = 0; i < grouped_surface_list.Count; i++)
          {
            using (ObjectAttributes tempo = att.Duplicate())
            {
              breps = grouped_surface_list[i];
              if (b_glyph_group_output && 1 < breps.Length)
              {
                if (grouped_surface_list.Count == text.PlainText.Length)
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{text.PlainText[i]}")));
                else
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{i}")));
              }

              if (b_group_output)
                tempo.AddToGroup(nTextGroupIndex);

              tempo.SetUserString("TextObject_String", textString);
              tempo.SetUserString("TextObject_Font", fontName);
              tempo.SetUserString("TextObject_Height", sizeString);
              tempo.SetUserString("TextObject_Bold", boldString);
              tempo.SetUserString("TextObject_Italic", italicString);

              int count = breps.Length;
              // Breps reach the document only when the pick succeeded.
              if (res == Rhino.Commands.Result.Success)
              {
                for (int j = 0; j < count; j++)
                {
                  breps[j].Transform(xform);
                  doc.Objects.AddBrep(breps[j], tempo);
                }
              }
            }
          }
        }
        return res;
      }
      else if (2 == textObjectType)
      {
        // Polysurfaces have thickness; the same thickness is passed to the grouped call so grouped
        // and ungrouped output match in depth.
        Brep[] breps = text.CreatePolySurfaces(dimstyle, thickness, b_lower_case_as_small_caps, small_caps_scale, added_spacing);
        using (var posObj = new PositionObjects(text.Plane.Origin, null, breps, null, b_use_text_center_for_placement))
        {
          Transform xform;
          res = posObj.GetTransform(out xform);

          List<Brep[]> grouped_polysurface_list = new List<Brep[]>();
          if (!b_group_output && !b_glyph_group_output)
            grouped_polysurface_list.Add(breps);
          else
            grouped_polysurface_list = text.CreatePolysurfacesGrouped(dimstyle, small_caps_scale, thickness, added_spacing);

          for (int i = 0; i < grouped_polysurface_list.Count; i++)
          {
            using (ObjectAttributes tempo = att.Duplicate())
            {
              breps = grouped_polysurface_list[i];
              if (b_glyph_group_output && 1 < breps.Length)
              {
                if (grouped_polysurface_list.Count == text.PlainText.Length)
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{text.PlainText[i]}")));
                else
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{i}")));
              }

              if (b_group_output)
                tempo.AddToGroup(nTextGroupIndex);

              tempo.SetUserString("TextObject_String", textString);
              tempo.SetUserString("TextObject_Font", fontName);
              tempo.SetUserString("TextObject_Height", sizeString);
              tempo.SetUserString("TextObject_Bold", boldString);
              tempo.SetUserString("TextObject_Italic", italicString);

              int count = breps.Length;
              if (res == Rhino.Commands.Result.Success)
              {
                for (int j = 0; j < count; j++)
                {
                  breps[j].Transform(xform);
                  doc.Objects.AddBrep(breps[j], tempo);
                }
              }
            }
          }
        }

        return res;
      }
      else if (3 == textObjectType)
      {
        // Extrusions also use thickness; PositionObjects receives them in its extrusion slot so
        // the preview draws extrusion wires.
        Extrusion[] extrusions = text.CreateExtrusions(dimstyle, thickness, b_lower_case_as_small_caps, small_caps_scale, added_spacing);
        using (var posObj = new PositionObjects(text.Plane.Origin, null, null, extrusions, b_use_text_center_for_placement))
        {
          Transform xform;
          res = posObj.GetTransform(out xform);

          List<Extrusion[]> grouped_extrusion_list = new List<Extrusion[]>();
          if (!b_group_output && !b_glyph_group_output)
            grouped_extrusion_list.Add(extrusions);
          else
            grouped_extrusion_list = text.CreateExtrusionsGrouped(dimstyle, small_caps_scale, thickness, added_spacing);

          for (int i = 0; i < grouped_extrusion_list.Count; i++)
          {
            using (ObjectAttributes tempo = att.Duplicate())
            {
              extrusions = grouped_extrusion_list[i];
              if (b_glyph_group_output && 1 < extrusions.Length)
              {
                if (grouped_extrusion_list.Count == text.PlainText.Length)
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{text.PlainText[i]}")));
                else
                  tempo.AddToGroup(doc.Groups.Add(string.Format($"{i}")));
              }

              if (b_group_output)
                tempo.AddToGroup(nTextGroupIndex);

              tempo.SetUserString("TextObject_String", textString);
              tempo.SetUserString("TextObject_Font", fontName);
              tempo.SetUserString("TextObject_Height", sizeString);
              tempo.SetUserString("TextObject_Bold", boldString);
              tempo.SetUserString("TextObject_Italic", italicString);

              int count = extrusions.Length;
              if (res == Rhino.Commands.Result.Success)
              {
                for (int j = 0; j < count; j++)
                {
                  extrusions[j].Transform(xform);
                  doc.Objects.AddExtrusion(extrusions[j], tempo);
                }
              }
            }
          }
        }

        return res;
      }
      else
      {
        // Unsupported output type.
        return Rhino.Commands.Result.Failure;
      }
    }

    /// <summary>
    /// Point picker that previews geometry following the cursor and returns the transform for the
    /// final point. It works out one bounding box over all supplied geometry, recomputes the
    /// transform on each mouse move, draws the moved geometry during the pick, and GetTransform
    /// runs the pick.
    /// </summary>
    private class PositionObjects : GetPoint
    {
      /// <summary>
      /// Current placement transform; rewritten on every mouse move and once more from the final
      /// point.
      /// </summary>
      private Transform m_xform;
      private readonly Curve[] m_curves;
      private readonly Brep[] m_breps;
      private readonly Extrusion[] m_extrusions;
      private readonly bool m_b_use_text_center_for_placement;
      /// <summary>
      /// Starts Empty and grows by union with each supplied object's box; used only when placement
      /// is by text center.
      /// </summary>
      private BoundingBox m_bbox;
      private Point3d m_startPt;
      /// <summary>
      /// Any of the three arrays may be null; only the non-null ones count toward the box and the
      /// preview.
      /// </summary>
      public PositionObjects(Point3d startPt, Curve[] curves, Brep[] breps, Extrusion[] extrusions, bool bUseTextCenterForPlacement)
      {
        m_startPt = startPt;
        m_bbox = BoundingBox.Empty;
        m_curves = curves;
        m_breps = breps;
        m_extrusions = extrusions;
        m_b_use_text_center_for_placement = bUseTextCenterForPlacement;

        // Accurate bounding boxes are requested, so the center used for placement follows the
        // actual geometry.
        int count, i;
        if (null != m_curves)
        {
          count = m_curves.Length;
          for (i = 0; i < count; i++)
            m_bbox = BoundingBox.Union(m_bbox, m_curves[i].GetBoundingBox(true));
        }

        if (null != breps)
        {
          count = breps.Length;
          for (i = 0; i < count; i++)
            m_bbox = BoundingBox.Union(m_bbox, breps[i].GetBoundingBox(true));
        }

        if (null != m_extrusions)
        {
          count = m_extrusions.Length;
          for (i = 0; i < count; i++)
            m_bbox = BoundingBox.Union(m_bbox, m_extrusions[i].GetBoundingBox(true));
        }
      }

      /// <summary>
      /// The base point is the stored start point's X and Y (or the box center's X and Y) read as
      /// coordinates on the viewport's construction plane. The move runs from there to the picked
      /// point and is applied after a change of basis between that plane and world XY. Example:
      /// world XY construction plane, start (2,3,0), pick (10,10,0): the base is (2,3,0), the move
      /// is (8,7,0) and the change of basis is identity, so the geometry shifts by (8,7,0).
      /// </summary>
      public void CalculateTransform(RhinoViewport viewport, Point3d point)
      {
        Plane plane = viewport.ConstructionPlane();
        Point3d basept = plane.PointAt(m_startPt.X, m_startPt.Y);
        if (m_b_use_text_center_for_placement)
          basept = plane.PointAt(m_bbox.Center.X, m_bbox.Center.Y);

        Vector3d move = point - basept;
        m_xform = Transform.Translation(move);
        Transform mod_xf = Transform.ChangeBasis(plane, Plane.WorldXY);
        // Product order means the change of basis is applied to the geometry first, then the
        // translation.
        m_xform = m_xform * mod_xf;
      }

      protected override void OnMouseMove(GetPointMouseEventArgs e)
      {
        base.OnMouseMove(e);
        // Computed after the base handler so the following dynamic draw shows the current cursor
        // position.
        CalculateTransform(e.Viewport, e.Point);
      }

      /// <summary>
      /// Draws the untransformed geometry through a pushed model transform, so nothing is copied
      /// per frame.
      /// </summary>
      protected override void OnDynamicDraw(GetPointDrawEventArgs e)
      {
        base.OnDynamicDraw(e);

        e.Display.PushModelTransform(m_xform);
        bool bShowSurfaceEdges = e.Display.DisplayPipelineAttributes.ShowSurfaceEdges;
        // Surface edges are forced on so brep wires are visible; the previous setting is saved
        // here and put back below.
        e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = true;

        int count, i;
        if (null != m_curves)
        {
          count = m_curves.Length;
          for (i = 0; i < count; i++)
          {
            e.Display.DrawCurve(m_curves[i], Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor);
          }
        }

        if (null != m_breps)
        {
          count = m_breps.Length;
          for (i = 0; i < count; i++)
          {
            e.Display.DrawBrepWires(m_breps[i], Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor);
          }
        }

        if (null != m_extrusions)
        {
          count = m_extrusions.Length;
          for (i = 0; i < count; i++)
          {
            e.Display.DrawExtrusionWires(m_extrusions[i], Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor);
          }
        }

        // Restoring the setting and popping the transform keep the push and pop balanced for later
        // drawing in the pipeline.
        e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = bShowSurfaceEdges;
        e.Display.PopModelTransform();
      }

      /// <summary>
      /// Runs the pick and maps it to a command result.
      /// </summary>
      public Rhino.Commands.Result GetTransform(out Transform xform)
      {
        // Identity is returned whenever the pick does not succeed.
        xform = Transform.Identity;

        Get();
        Rhino.Commands.Result rc = CommandResult();
        if (rc == Rhino.Commands.Result.Success)
        {
          // Recomputed from the final view and point, since the last mouse-move transform need not
          // match a typed or snapped point.
          CalculateTransform(View().ActiveViewport, Point());
          xform = m_xform;
        }
        return rc;
      }
    }

    /// <summary>
    /// Wraps PositionTextGetpoint, which is disposed on return. On Success the caller's plane
    /// becomes the returned plane with its origin moved to the picked point; otherwise the caller's
    /// plane is left as it was.
    /// </summary>
    private static Rhino.Commands.Result PositionText(RhinoDoc doc, ref Plane plane, TextEntity textEntity, DimensionStyle dimensionStyle)
    {
      using (PositionTextGetpoint getPointTextPosition = new PositionTextGetpoint(doc, plane, textEntity, dimensionStyle))
      {
        getPointTextPosition.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text location", 2115));

        Plane planeResult;
        Rhino.Commands.Result result = getPointTextPosition.GetTextPosition(out planeResult);
        if (result == Rhino.Commands.Result.Success)
        {
          plane = planeResult;
          plane.Origin = getPointTextPosition.Point();
        }
        return result;
      }
    }

    private Rhino.Commands.Result RunInteractive(TextV9ViewModel model)
    {
      // Panel bound to the view model, so edits in the dialog go straight into the model
      // RunCommand reads afterwards.
      TextV9Panel panel = new TextV9Panel(true, false, false);
      panel.DataContext = model;
      int singleLineExtraHeight = 0;
      if (2 < Screen.PrimaryScreen.LogicalPixelSize)
        singleLineExtraHeight = 50;
      int headerHeight = 45;

      // Height adds the 45-pixel header: 397 by 564 on macOS, 327 by 494 elsewhere.
      Size size = new Size(
        Rhino.Runtime.HostUtils.RunningOnOSX ? 397 : 327,
        (Rhino.Runtime.HostUtils.RunningOnOSX ? 519 : 449) + headerHeight);
      // The minimum equals the starting size, so the dialog can grow but not shrink.
      Size min_size = size;
      CommandDialog win = new CommandDialog
      {
        Size = size,
        Resizable = true,
        MinimumSize = min_size,
        Content = panel,
        FocusDefaultButtonOnLoad = false,
      };

      win.Title = Rhino.UI.Localization.LocalizeString("Text", 707);

      // Blank or whitespace-only text turns the dialog result into Cancel, so RunCommand restores
      // the style and adds nothing; "   " counts as blank.
      win.Closed += (object sender, System.EventArgs args) =>
        {
          // suppress default behaivor if the user "cancels" from the dialog (escape key)
          if (string.IsNullOrWhiteSpace(model.TextString))
            win.Result = Rhino.Commands.Result.Cancel;
        };

      // The dialog's Result becomes the command's result.
      return win.ShowModal(RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Sets the model's font from the given name, or prompts for one when input is null or empty.
    /// No entered string, an empty trimmed name, or the font already selected leaves the model
    /// unchanged.
    /// </summary>
    private void GetFontName(TextV9ViewModel model, string input = null)
    {
      string font_name = input;
      if (string.IsNullOrEmpty(font_name))
      {
        GetString get_name = new GetString();
        get_name.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter new font name", 1507));
        get_name.AcceptUndo(false);
        GetResult get_rc = get_name.Get();

        if (get_rc != GetResult.String)
          return; // no change

        font_name = get_name.StringResult();
      }

      // Double quotes, spaces and tabs are stripped from both ends, so "\"Arial \"" becomes Arial.
      char[] charArray = new char[] { '\"', ' ', '\t' };
      font_name = font_name.TrimStart(charArray);
      font_name = font_name.TrimEnd(charArray);
      if (string.IsNullOrEmpty(font_name))
        return; // no change

      // Case-insensitive match against the current font means no change.
      if (string.Equals(font_name, model.SelectedFontQuartetName, System.StringComparison.InvariantCultureIgnoreCase))
        return; // no change

      string quartet_name = null;
      // The first quartet whose name matches ignoring case is taken, and its own casing is stored,
      // so "arial" selects the listed "Arial".
      foreach (var quartet in model.FontQuartets)
      {
        if (string.Equals(font_name, quartet.QuartetName, System.StringComparison.InvariantCultureIgnoreCase)
          || string.Equals(font_name, quartet.QuartetName, System.StringComparison.InvariantCultureIgnoreCase)
          )
        {
          quartet_name = quartet.QuartetName;
          break;
        }
      }

      if (null == quartet_name)
      {
        // Unknown names only print a message; the model keeps its font.
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("{0} is not a valid font name.", 1508), font_name);
      }
      else
      {
        model.SelectedFontQuartetName = quartet_name;
      }
    }

    /// <summary>
    /// Horizontal-alignment option values. The picked index is cast straight to
    /// TextHorizontalAlignment, so this order must match that enum's order.
    /// </summary>
    private List<LocalizeStringPair> GetHorizontalNameList()
    {
      List<LocalizeStringPair> list = new List<LocalizeStringPair>()
      {
        Rhino.UI.Localization.LocalizeCommandOptionValue("Left", 1545),         // left
        Rhino.UI.Localization.LocalizeCommandOptionValue("Center", 1546),       // center
        Rhino.UI.Localization.LocalizeCommandOptionValue("Right", 1548)         // right
      };

      return list;
    }

    /// <summary>
    /// Vertical-alignment option values; the switch in RunScript maps index 0, 1, 2 to Top, Middle,
    /// Bottom in this order.
    /// </summary>
    private List<LocalizeStringPair> GetVerticalNameList()
    {
      List<LocalizeStringPair> list = new List<LocalizeStringPair>()
      {
        Rhino.UI.Localization.LocalizeCommandOptionValue("Top", 1549),         // top
        Rhino.UI.Localization.LocalizeCommandOptionValue("Middle", 1550),      // middle
        Rhino.UI.Localization.LocalizeCommandOptionValue("Bottom", 1551),      // bottom
      };

      return list;
    }

    /// <summary>
    /// Mask option values; the picked index is stored as SelectedMaskTypeIndex, so None is 0,
    /// Background 1 and Color 2.
    /// </summary>
    private List<LocalizeStringPair> GetMaskType()
    {
      List<LocalizeStringPair> list = new List<LocalizeStringPair>()
      {
        Rhino.UI.Localization.LocalizeCommandOptionValue("None", 1980),
        Rhino.UI.Localization.LocalizeCommandOptionValue("Background", 1981),
        Rhino.UI.Localization.LocalizeCommandOptionValue("Color", 1982)
      };

      return list;
    }
    /// <summary>
    /// Command-line loop: each pass builds a fresh prompt whose options show the model's current
    /// values. Picking an option updates the model and prompts again. A non-blank string sets the
    /// text and ends with Success, and Cancel ends with Cancel. rc starts as Nothing, which is
    /// returned if the loop ends on a Nothing result.
    /// </summary>
    private Rhino.Commands.Result RunScript(TextV9ViewModel model, RhinoDoc doc)
    {
      Rhino.Commands.Result rc = Rhino.Commands.Result.Nothing;
      GetResult res = 0;

      // Local copy used as the Style list's default index; it is updated when a style is picked so
      // the next prompt shows that choice.
      int old_dimstyle_index = doc.DimStyles.CurrentIndex;

      // Options used for text "Mask" set up.
      int option_mask = model.SelectedMaskTypeIndex;
      // Mask options are built once, outside the loop, so values picked on one pass stay on the
      // next; the margin is limited to 0 and above.
      double offset = model.MaskOffset;
      OptionDouble option_offset = new OptionDouble(offset, 0, double.MaxValue);
      var col = model.EtoMaskColor;
      // The Eto mask color is carried into a System.Drawing color through its ARGB value for
      // OptionColor.
      var col_original = System.Drawing.Color.FromArgb(col.ToArgb());
      OptionColor option_mask_color = new OptionColor(col_original);

      // Ends only on Cancel or Nothing; picking an option or entering blank text goes round again.
      while (res != GetResult.Cancel && res != GetResult.Nothing)
      {
        GetString get_string = new GetString();
        get_string.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Text String", 79));
        get_string.AcceptUndo(false);
        // An empty response is not accepted, so Enter alone does not end the prompt with Nothing.
        get_string.AcceptNothing(false);

        var annotation_style_names = new List<string>(model.AnnotationStyleNames.Count());
        foreach (var name in model.AnnotationStyleNames)
        {
          // Spaces and hyphens become underscores for the option list; "Default - Large" becomes
          // "Default___Large". List order is kept, so a picked index maps back to the unaltered
          // name.
          var keyword = name.Replace(' ', '_').Replace('-', '_');
          annotation_style_names.Add(keyword);
        }

        int text_style_index = -1;
        int maskTypeIndex = -1;
        int getColorOptionIndex = -1;
        int getOffsetOptionIndex = -1;

        text_style_index = get_string.AddOptionList(Rhino.UI.Localization.LocalizeCommandOptionName("Style", 97), annotation_style_names, old_dimstyle_index);
        // Rebuilt each pass from the model, so the prompt shows the latest height and rotation.
        var height_option = new OptionDouble(model.TextHeight);
        int height_options_index = get_string.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("Height", 99), ref height_option);
        var rotation_option = new OptionDouble(model.TextRotationDegrees);
        int rotation_options_index = get_string.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("Rotation", 100), ref rotation_option);

        // Mask options
        maskTypeIndex = get_string.AddOptionList(Rhino.UI.Localization.LocalizeCommandOptionName("Mask", 1977), GetMaskType(), model.SelectedMaskTypeIndex);
        getOffsetOptionIndex = get_string.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("MaskMargin", 1978), ref option_offset);
        getColorOptionIndex = get_string.AddOptionColor(Rhino.UI.Localization.LocalizeCommandOptionName("MaskColor", 1979), ref option_mask_color);

        var optionNo = Rhino.UI.Localization.LocalizeCommandOptionValue("No", 1537);
        string noEnglish = Rhino.UI.Localization.LocalizeString("No", 1509);
        var optionYes = Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 1538);
        string yesEnglish = Rhino.UI.Localization.LocalizeString("Yes", 1510);
        int horizontal_option_index = -1;
        int vertical_option_index = -1;
        int type_option_index = -1;
        int group_option_index = -1;
        OptionDouble option_thickness = new OptionDouble(model.TextObjectThickness);
        int thickness_option_index = -1;
        OptionToggle option_group_output = new OptionToggle(model.TextObjectGrouping, optionNo, optionYes);
        int option_glyph_group_output = -1;
        OptionToggle option_group_glyph_group_output = new OptionToggle(model.TextObjectGlyphGrouping, optionNo, optionYes);
        int allow_single_stroke_option_index = -1;
        OptionToggle option_allow_single_stroke = new OptionToggle(model.TextObjectAllowSingleStroke, optionNo, optionYes);
        int option_italic = -1;
        OptionToggle option_scripted_italic = new OptionToggle(model.TextObjectScriptedItalic, optionNo, optionYes);
        int option_bold = -1;
        OptionToggle option_scripted_bold = new OptionToggle(model.TextObjectScriptedBold, optionNo, optionYes);
        int lower_as_small_caps_index = -1;
        OptionToggle option_lower_as_small_caps = new OptionToggle(model.TextObjectMakeSmallCaps, optionNo, optionYes);
        int small_caps_scale_index = -1;
        OptionDouble option_small_caps_scale_double = new OptionDouble(model.TextObjectSmallCapsScale);
        int added_spacing_index = -1;
        OptionToggle option_added_spacing = new OptionToggle(model.TextObjectAddSpacing, optionNo, optionYes);
        int spacing_index = -1;

        OptionDouble option_spacing_double = new OptionDouble(model.TextObjectSpacing);
        int use_text_center_for_position_index = -1;
        OptionToggle option_use_text_center_for_position = new OptionToggle(model.TextObjectUseTextCenterToPosition, optionNo, optionYes);
        int hash_font_option = -1;
        int keyword_font_option = -1;
        int use_kerning_index = -1;
        OptionToggle option_use_kerning = new OptionToggle(model.TextObjectUseKerning, optionNo, optionYes);

        // Reads the literal string, so text with spaces is taken as one entry.
        res = get_string.GetLiteralString();
        switch (res)
        {
          case GetResult.Option:
            // The picked option's index is compared with the index recorded for each option; the
            // first equal branch updates the model and echoes the new value.
            CommandLineOption optionCommandLine = get_string.Option();

            // Text Style
            if (text_style_index == optionCommandLine.Index)
            {
              old_dimstyle_index = optionCommandLine.CurrentListOptionIndex;
              // The unaltered style name at the picked position becomes the model's parent style.
              var styleName = model.AnnotationStyleNames.ToList()[old_dimstyle_index];

              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("StyleName: {0}", 93), styleName);
              model.ParentDimensionStyleName = styleName;
            }

            // Text Height
            else if (height_options_index == optionCommandLine.Index)
            {
              var height = height_option.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Height: {0}", 94), height);
              model.TextHeight = height;
            }

            // Text Rotation
            else if (rotation_options_index == optionCommandLine.Index)
            {
              double rotation = rotation_option.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Rotation: {0}", 95), rotation);
              model.TextRotationDegrees = rotation;
            }
            else if (type_option_index == optionCommandLine.Index)
            {
              model.TextObjectType = optionCommandLine.CurrentListOptionIndex;
              string sType = Rhino.UI.Localization.LocalizeString("Curves", 1512);
              if (1 == model.TextObjectType)
                sType = Rhino.UI.Localization.LocalizeString("Surfaces", 1513);
              else if (2 == model.TextObjectType)
                sType = Rhino.UI.Localization.LocalizeString("Solids", 1514);
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("CreateGeometry: {0}", 1515), sType);
            }
            else if (thickness_option_index == optionCommandLine.Index)
            {
              model.TextObjectThickness = option_thickness.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Thickness: {0}", 1516), model.TextObjectThickness);
            }
            else if (group_option_index == optionCommandLine.Index)
            {
              model.TextObjectGrouping = option_group_output.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("GroupOutput: {0}", 1517), model.TextObjectGrouping ? yesEnglish : noEnglish);
            }
            else if (option_glyph_group_output == optionCommandLine.Index)
            {
              model.TextObjectGlyphGrouping = option_group_glyph_group_output.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("GroupGlyphOutput: {0}", 1800), model.TextObjectGlyphGrouping ? yesEnglish : noEnglish);
            }
            else if (allow_single_stroke_option_index == optionCommandLine.Index)
            {
              model.TextObjectAllowSingleStroke = option_allow_single_stroke.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("AllowSingleStrokeFonts: {0}", 1518), model.TextObjectAllowSingleStroke ? yesEnglish : noEnglish);
            }
            else if (lower_as_small_caps_index == optionCommandLine.Index)
            {
              model.TextObjectMakeSmallCaps = option_lower_as_small_caps.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("LowerCaseAsSmallCaps: {0}", 1519), model.TextObjectMakeSmallCaps ? yesEnglish : noEnglish);
            }
            else if (small_caps_scale_index == optionCommandLine.Index)
            {
              model.TextObjectSmallCapsScale = option_small_caps_scale_double.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("SmallCapsScale: {0}", 1520), model.TextObjectSmallCapsScale);
            }
            else if (added_spacing_index == optionCommandLine.Index)
            {
              model.TextObjectAddSpacing = option_added_spacing.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("AddSpacing: {0}", 1521), model.TextObjectAddSpacing ? yesEnglish : noEnglish);
            }
            else if (use_kerning_index == optionCommandLine.Index)
            {
              model.TextObjectUseKerning = option_use_kerning.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("ApplyKerning: {0}", 2986), model.TextObjectUseKerning ? yesEnglish : noEnglish);
            }
            else if (spacing_index == optionCommandLine.Index)
            {
              model.TextObjectSpacing = option_spacing_double.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Spacing: {0}", 1522), model.TextObjectSpacing);
            }
            else if (use_text_center_for_position_index == optionCommandLine.Index)
            {
              model.TextObjectUseTextCenterToPosition = option_use_text_center_for_position.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("UseTextCenterToPosition: {0}", 1523), model.TextObjectUseTextCenterToPosition ? yesEnglish : noEnglish);
            }
            // keyword/hash font options
            else if (keyword_font_option == optionCommandLine.Index || hash_font_option == optionCommandLine.Index)
            {
              GetFontName(model, optionCommandLine.StringOptionValue);
            }
            else if (option_italic == optionCommandLine.Index)
            {
              model.TextObjectScriptedItalic = option_scripted_italic.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Italic: {0}", 1524), model.TextObjectScriptedItalic ? yesEnglish : noEnglish);
            }
            else if (option_bold == optionCommandLine.Index)
            {
              model.TextObjectScriptedBold = option_scripted_bold.CurrentValue;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Bold: {0}", 1525), model.TextObjectScriptedBold ? yesEnglish : noEnglish);
            }
            else if (horizontal_option_index == optionCommandLine.Index)
            {
              // The list index is narrowed to byte and cast to the alignment enum.
              model.HorizontalAlignment = (TextHorizontalAlignment)(byte)optionCommandLine.CurrentListOptionIndex;
              RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("HorizontalAlignment: {0}", 608), GetHorizontalNameList()[optionCommandLine.CurrentListOptionIndex]);
            }
            else if (vertical_option_index == optionCommandLine.Index)
            {
              switch (optionCommandLine.CurrentListOptionIndex)
              {
                case 0:
                  model.VerticalAlignment = TextVerticalAlignment.Top;
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("VerticalAlignment: {0}", 1035), GetVerticalNameList()[optionCommandLine.CurrentListOptionIndex]);
                  break;
                case 1:
                  model.VerticalAlignment = TextVerticalAlignment.Middle;
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("VerticalAlignment: {0}", 1036), GetVerticalNameList()[optionCommandLine.CurrentListOptionIndex]);
                  break;
                case 2:
                  model.VerticalAlignment = TextVerticalAlignment.Bottom;
                  RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("VerticalAlignment: {0}", 1037), GetVerticalNameList()[optionCommandLine.CurrentListOptionIndex]);
                  break;
              }
            }
            else if (maskTypeIndex == optionCommandLine.Index)
            {
              // Each list position maps to the same mask type index.
              switch (optionCommandLine.CurrentListOptionIndex)
              {
                case 0:
                  model.SelectedMaskTypeIndex = 0;
                  break;
                case 1:
                  model.SelectedMaskTypeIndex = 1;
                  break;
                case 2:
                  model.SelectedMaskTypeIndex = 2;
                  break;
              }
            }
            else if (getOffsetOptionIndex == optionCommandLine.Index)
            {
              model.MaskOffset = option_offset.CurrentValue;
            }
            else if (getColorOptionIndex == optionCommandLine.Index)
            {
              // The picked System.Drawing color is converted back to Eto for the model.
              model.EtoMaskColor = option_mask_color.CurrentValue.ToEto();
            }
            break;

          case GetResult.String:
            string input_string = get_string.StringResult();
            RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Text string: {0}", 96), input_string);
            // A blank entry is echoed but ignored, so the prompt repeats.
            if (!string.IsNullOrWhiteSpace(input_string))
            {
              // A typed backslash followed by n becomes a line break: A\nB gives two lines.
              input_string = input_string.Replace("\\n", "\n"); // Replace \n with proper newline character
              model.PlainText = input_string;
              // res is set to Cancel only to leave the loop; rc holds the real Success result.
              res = GetResult.Cancel;
              rc = Rhino.Commands.Result.Success;
            }
            break;

          case GetResult.Cancel:
            // Escape ends the loop with Cancel, which RunCommand treats as not Success.
            rc = Rhino.Commands.Result.Cancel;
            break;
        }
      }

      return rc;
    }
  }
}
