/*
 * Lets the user enter text and its formatting, then either adds an annotation text object or turns
 * the text into curves, surfaces, solids or extrusions. RunCommand hands off to RunCommandV9,
 * which prepares a reused TextEntity and a TextV9ViewModel, then runs either a command-line option
 * loop (scripted mode) or a modal dialog (interactive mode). After a successful edit it calls the
 * overridable ProduceResult; the default version places a text annotation through PositionText.
 * AddTextObjectResultsToDoc builds geometry from the text, and its nested PositionObjects getter
 * lets the user place it before it is added. The last rotation and any overridden height are kept
 * in instance fields and reused on later runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;

namespace Commands.Commands
{
    /// <summary>
    /// Abstract command base whose private fields act as memory between runs of the same command
    /// instance. Derived commands switch between annotation text and geometry output by overriding
    /// MakesGeometry, and can change what is produced by overriding OnBeforeEdit and ProduceResult.
    /// </summary>
    public abstract class RTextBaseCommand : Command
    {
        /// <summary>
        /// Last accepted rotation in degrees. It is copied into the model at the start of each run
        /// and written back only after editing returns Success, even if placement fails afterwards.
        /// </summary>
        private double m_text_rotation = 0.0;
        /// <summary>
        /// Created on the first run and reused after that. Later runs only reassign its parent
        /// style and font, so the previous text content is still there; scripted geometry mode
        /// offers it as the default string.
        /// </summary>
        private TextEntity m_text_entity = null;
        /// <summary>
        /// Zero means "no remembered height", so the style's own height is used. A positive value
        /// is pushed into the model as a height override on the next run. It is updated only after
        /// a successful non-geometry run.
        /// </summary>
        private double m_last_text_height = 0.0;

        /// <summary>
        /// When true, several things change: the analytics label, the dialog title and panel flag,
        /// and the scripted options (font, alignment and geometry options replace Style and Mask).
        /// The height is also not remembered.
        /// </summary>
        protected virtual bool MakesGeometry => false;

        /// <summary>
        /// Hook that runs after the model has received the remembered rotation and height, and
        /// before the dialog or option loop starts. The base version does nothing.
        /// </summary>
        internal virtual void OnBeforeEdit(RhinoDoc doc, TextEntity entity, TextV9ViewModel model, DimensionStyle dimstyle)
        {
        }

        /// <summary>
        /// Default result step: wraps the text to the model's wrap width if needed, resolves its
        /// dimension style, lets the user pick a location, then adds the text to the document. It
        /// returns Nothing if the style cannot be resolved, and otherwise whatever PositionText
        /// returns. Only on Success is anything added.
        /// </summary>
        internal virtual Result ProduceResult(RhinoDoc doc, ref Plane plane, TextEntity text, TextV9ViewModel model, RunMode mode)
        {
            var width = text.TextModelWidth;
            // Wrapping happens only when the text is wider than the chosen wrap width. For
            // example, a model width of 15 with WrapWidth 10 wraps at 10, while WrapWidth 20
            // leaves the text as is.
            if (model.WrapWidth < width)
            {
                text.TextIsWrapped = true;
                text.FormatWidth = model.WrapWidth;
                text.WrapText();
            }

            var dimstyle = text.GetDimensionStyle(model.ParentDimensionStyle);
            if (null == dimstyle)
                return Result.Nothing;

            // Custom PositionText function needed to traslate the basepoint of the command back to it's original position. 
            // This is needed as the modal text editors put the plane origin at 0,0,0 when positions the text. 
            var rc = PositionText(doc, ref plane, text, dimstyle);
            if (rc == Result.Success)
            {
                // The plane PositionText returned is applied before adding. Because plane is
                // passed by ref, the caller's plane variable also holds the new placement
                // afterwards.
                text.Plane = plane;
                doc.Objects.AddText(text, null);
            }
            return rc;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // All work happens in RunCommandV9; this override only passes the document and mode
            // through.
            return RunCommandV9(doc, mode);
        }


        /// <summary>
        /// Order matters here: it resolves the starting plane and style, prepares the shared entity
        /// and model, runs the editor, and only then produces the result. If either the editor or
        /// ProduceResult does not return Success, the document's current style index is put back to
        /// what it was on entry.
        /// </summary>
        private Result RunCommandV9(RhinoDoc doc, RunMode mode)
        {
            // Records a start event under a different label for geometry and annotation commands.
            RhinoAnalytics.Instance.Add(MakesGeometry ? "command: TextObject" : "command: Text", "start");

            // The starting plane is world XY when there is no active view, otherwise the active
            // viewport's construction plane. ProduceResult receives it as the initial placement
            // plane.
            var view = doc.Views.ActiveView;
            var plane = Plane.WorldXY;
            if (null != view)
                plane = view.ActiveViewport.ConstructionPlane();

            // Captured before anything can change the current style, so it can be restored when
            // editing or placement ends without Success.
            int current_dimstyle = doc.DimStyles.CurrentIndex;
            var dimstyle = doc.DimStyles.Current;

            // Check for custom font in case the font installed is not a quartet
            if (!Functions.QuartetNameIsInstalled(dimstyle.Font.QuartetName))
            {
                // Falls back to the default font when the style's font quartet is not installed,
                // so the editor starts with a usable font.
                dimstyle.Font = Functions.DefaultRhinoFont;
            }

            // First run builds the entity from the current style. Later runs keep its content and
            // only rebind the style and font.
            if (null == m_text_entity)
            {
                m_text_entity = TextEntity.CreateWithTextRuns(null, dimstyle);
            }
            else
            {
                m_text_entity.ParentDimensionStyle = dimstyle;
                // Puts the style's font directly on the existing entity so a font left over from
                // the previous run does not stay.
                m_text_entity.SetFontDirect(dimstyle.Font, true);
            }
            // placing the text in it's orign, so the UI knows the basepoint
            m_text_entity.Plane = Plane.WorldXY;


            // Text is placed at world XY origin before the model is built. Positioning in the
            // modal editors is relative to that base point, which PositionText later moves to the
            // picked location.
            var model = new TextV9ViewModel(0, doc, m_text_entity, dimstyle);
            model.TextRotationDegrees = m_text_rotation;
            // Only a positive remembered height is applied, so a zero value leaves the style's
            // height in effect.
            if (m_last_text_height > 0.0)
            {
                model.TextHeight = m_last_text_height;
            }
            // Called after the model has its initial values, so overrides can adjust or replace
            // them before the user sees them.
            OnBeforeEdit(doc, m_text_entity, model, dimstyle);
            // Scripted runs use the command-line loop in RunScriptV9; any other mode shows the
            // modal dialog.
            var rc = mode == RunMode.Scripted ? RunScriptV9(model, doc) : RunInteractiveV9(model);
            // An editor that did not return Success ends the command early. Rotation and height
            // are not saved in that case.
            if (rc != Result.Success)
            {
                // Restore original current dimstyle index
                if (current_dimstyle != doc.DimStyles.CurrentIndex)
                    doc.DimStyles.SetCurrent(current_dimstyle, true);
                return rc;
            }

            // Rotation is kept as soon as editing succeeds, before placement, so a cancelled
            // placement still remembers it.
            m_text_rotation = model.TextRotationDegrees;
            rc = ProduceResult(doc, ref plane, m_text_entity, model, mode);
            // Height memory applies only to annotation text. An explicit height override is stored
            // for the next run; otherwise the field is reset to 0 so the style height is used
            // again.
            if (rc == Result.Success && !MakesGeometry)
            {
                if (model.IsTextHeightOverridden)
                {
                    m_last_text_height = model.TextHeight;
                }
                else
                {
                    m_last_text_height = 0.0;
                }
            }
            // Restore original current dimstyle index
            if (rc != Result.Success && current_dimstyle != doc.DimStyles.CurrentIndex)
                doc.DimStyles.SetCurrent(current_dimstyle, true);

            // Redraw runs on every path that reaches this point, successful or not, so the views
            // show any added objects.
            doc.Views.Redraw();

            return rc;
        }

        /// <summary>
        /// Builds geometry from the text, lets the user position it, and adds each piece with
        /// grouping and user strings. textObjectType selects the geometry: 0 curves, 1 surfaces, 2
        /// polysurfaces, 3 extrusions. The result is the positioning result, or Failure for a null
        /// entity or any other type value. Note that the scripted CreateGeometry list only offers
        /// indexes 0 to 2.
        /// </summary>
        internal Result AddTextObjectResultsToDoc(RhinoDoc doc, int textObjectType, TextV9ViewModel model, TextEntity text, DimensionStyle dimstyle)
        {
            bool allowSingleStrokeFonts = model.TextObjectAllowSingleStroke;
            bool grouping = model.TextObjectGrouping;
            bool makeSmallCaps = model.TextObjectMakeSmallCaps;
            // The small-caps scale is a percentage turned into a factor, so 70 becomes 0.7. It is
            // 1.0 when small caps are off.
            double dSmallScale = model.TextObjectMakeSmallCaps ? model.TextObjectSmallCapsScale / 100.0 : 1.0;
            double thickness = model.TextObjectThickness;
            // Extra spacing is used only when the AddSpacing flag is on; otherwise it is 0.
            double spacing = model.TextObjectAddSpacing ? model.TextObjectSpacing : 0.0;
            // A null entity fails before any group or object is created.
            if (null == text)
                return Result.Failure;


            // Add a group for this text
            int text_group_index = -1;
            // One group for the whole text, named after its plain text. The index stays -1 when
            // grouping is off and is only used when grouping is on.
            if (grouping)
            {
                text_group_index = doc.Groups.Add(text.PlainText);
            }

            // Base attributes; each output set gets its own disposable copy, so group membership
            // added to one set does not leak into the others.
            ObjectAttributes attributes = doc.CreateDefaultAttributes();


            // These two settings are written into the passed style object itself, before any
            // geometry is created from it.
            dimstyle.DrawForward = false;
            dimstyle.UseKerning = model.TextObjectUseKerning;


            // The values below are written as user strings on every created object. Height uses
            // the current culture's number formatting, and bold and italic are stored as "Yes" or
            // "No".
            string textString = model.PlainTextWithFields;
            string fontName = model.SelectedFontQuartetName;
            string textHeight = model.TextHeight.ToString();
            string fontWeight = model.FontIsBold ? "Yes" : "No";
            string fontStyle = model.FontIsItalic ? "Yes" : "No";
            // Remains Failure if textObjectType matches no branch.
            Result rc = Result.Failure;
            int i, count, j;


            // Curve output. The full curve set is made first, for the placement preview and its
            // bounding box.
            if (0 == textObjectType)
            {
                Curve[] curves = text.CreateCurves(dimstyle, allowSingleStrokeFonts, makeSmallCaps, dSmallScale, spacing);

                // The getter previews only these curves. It is disposed when this branch's scope
                // ends.
                using var positioner = new PositionObjects(text.Plane.Origin, curves, null, null, model.TextObjectUseTextCenterToPosition);
                // Asks the user for the location. On anything but Success the transform stays
                // identity and no curves are added below.
                rc = positioner.GetTransform(out var xform);

                List<Curve[]> curves_list = new List<Curve[]>();
                // Without any grouping, the previewed curves themselves are transformed and added.
                // With grouping, a fresh grouped set is generated, so the previewed curves are not
                // the ones added.
                if (!grouping && !model.TextObjectGlyphGrouping)
                {
                    curves_list.Add(curves);
                }
                else
                {
                    curves_list = text.CreateCurvesGrouped(dimstyle, allowSingleStrokeFonts, makeSmallCaps, dSmallScale, spacing);
                }
                count = curves_list.Count;
                for (i = 0; i < count; i++)
                {
                    // A fresh copy per set keeps each set's group memberships separate.
                    using var _attributes = attributes.Duplicate();


                    curves = curves_list[i];
                    // A per-glyph group is made only for sets with more than one piece. It is
                    // named after the character when the set count equals the text length,
                    // otherwise after the set index. For example, "AB" giving 2 sets names groups
                    // "A" and "B"; 3 sets from "AB" gives "0", "1", "2".
                    if (model.TextObjectGlyphGrouping && 1 < curves.Length)
                    {
                        if (count == text.PlainText.Length)
                            _attributes.AddToGroup(doc.Groups.Add($"{text.PlainText[i]}"));
                        else
                            _attributes.AddToGroup(doc.Groups.Add($"{i}"));
                    }

                    // The whole-text group is added as well, so an object can belong to both its
                    // glyph group and the text group.
                    if (grouping)
                        _attributes.AddToGroup(text_group_index);

                    // Stuff in user string and do it
                    _attributes.SetUserString("TextObject_String", textString);
                    _attributes.SetUserString("TextObject_Font", fontName);
                    _attributes.SetUserString("TextObject_Height", textHeight);
                    _attributes.SetUserString("TextObject_Bold", fontWeight);
                    _attributes.SetUserString("TextObject_Italic", fontStyle);
                    int numCurves = curves.Length;
                    // Each curve is transformed in place by the picked transform and then added
                    // with this set's attributes.
                    if (Result.Success == rc)
                    {
                        for (j = 0; j < numCurves; j++)
                        {
                            curves[j].Transform(xform);
                            doc.Objects.AddCurve(curves[j], _attributes);
                        }
                    }
                }
            }
            else if (1 == textObjectType)
            {
                // Surface output follows the same steps as curves. Note the grouped creation call
                // takes the small-caps scale but no small-caps or single-stroke flag.
                Brep[] breps = text.CreateSurfaces(dimstyle, makeSmallCaps, dSmallScale, spacing);

                using var positioner = new PositionObjects(text.Plane.Origin, null, breps, null, model.TextObjectUseTextCenterToPosition);
                // Only a Success result lets the breps below be transformed and added.
                rc = positioner.GetTransform(out var xform);

                List<Brep[]> breps_list = new List<Brep[]>();
                if (!grouping && !model.TextObjectGlyphGrouping)
                {
                    // No grouping: the previewed breps are the ones transformed and added.
                    breps_list.Add(breps);
                }
                else
                {
                    breps_list = text.CreateSurfacesGrouped(dimstyle, dSmallScale, spacing);
                }
                count = breps_list.Count;
                for (i = 0; i < count; i++)
                {
                    using var _attributes = attributes.Duplicate();
                    breps = breps_list[i];
                    // Same glyph-group naming rule as the curve branch: character name when counts
                    // match, otherwise the index.
                    if (model.TextObjectGlyphGrouping && 1 < breps.Length)
                    {
                        if (count == text.PlainText.Length)
                            _attributes.AddToGroup(doc.Groups.Add($"{text.PlainText[i]}"));
                        else
                            _attributes.AddToGroup(doc.Groups.Add($"{i}"));
                    }

                    if (grouping)
                        _attributes.AddToGroup(text_group_index);

                    // Stuff in user string and do it
                    _attributes.SetUserString("TextObject_String", textString);
                    _attributes.SetUserString("TextObject_Font", fontName);
                    _attributes.SetUserString("TextObject_Height", textHeight);
                    _attributes.SetUserString("TextObject_Bold", fontWeight);
                    _attributes.SetUserString("TextObject_Italic", fontStyle);
                    int numBreps = breps.Length;
                    // Each brep is moved by the picked transform and added only when placement
                    // succeeded.
                    if (Result.Success == rc)
                    {
                        for (j = 0; j < numBreps; j++)
                        {
                            breps[j].Transform(xform);
                            doc.Objects.AddBrep(breps[j], _attributes);
                        }
                    }
                }
            }
            else if (2 == textObjectType)
            {
                // Solid output from polysurfaces with the given thickness. The ungrouped call
                // takes thickness before the small-caps arguments, while the grouped call takes it
                // after the scale.
                Brep[] breps = text.CreatePolySurfaces(dimstyle, thickness, makeSmallCaps, dSmallScale, spacing);

                using var positioner = new PositionObjects(text.Plane.Origin, null, breps, null, model.TextObjectUseTextCenterToPosition);
                // The user picks the location here; a non-Success result leaves these solids out
                // of the document.
                rc = positioner.GetTransform(out var xform);

                List<Brep[]> breps_list = new List<Brep[]>();
                if (!grouping && !model.TextObjectGlyphGrouping)
                {
                    // Without grouping, the previewed solids are the ones added.
                    breps_list.Add(breps);
                }
                else
                {
                    breps_list = text.CreatePolysurfacesGrouped(dimstyle, dSmallScale, thickness, spacing);
                }
                count = breps_list.Count;
                for (i = 0; i < count; i++)
                {
                    using var _attributes = attributes.Duplicate();

                    breps = breps_list[i];
                    // Glyph groups follow the same naming rule as the other branches.
                    if (model.TextObjectGlyphGrouping && 1 < breps.Length)
                    {
                        if (count == text.PlainText.Length)
                            _attributes.AddToGroup(doc.Groups.Add($"{text.PlainText[i]}"));
                        else
                            _attributes.AddToGroup(doc.Groups.Add($"{i}"));
                    }
                    if (grouping)
                        _attributes.AddToGroup(text_group_index);

                    // Stuff in user string and do it
                    _attributes.SetUserString("TextObject_String", textString);
                    _attributes.SetUserString("TextObject_Font", fontName);
                    _attributes.SetUserString("TextObject_Height", textHeight);
                    _attributes.SetUserString("TextObject_Bold", fontWeight);
                    _attributes.SetUserString("TextObject_Italic", fontStyle);
                    int numBreps = breps.Length;
                    // Transform and add only after a successful pick.
                    if (Result.Success == rc)
                    {
                        for (j = 0; j < numBreps; j++)
                        {
                            breps[j].Transform(xform);
                            doc.Objects.AddBrep(breps[j], _attributes);
                        }
                    }
                }
            }
            else if (3 == textObjectType)
            {
                // Extrusion output, built with the same thickness and small-caps arguments as the
                // solid branch.
                Extrusion[] extrusions = text.CreateExtrusions(dimstyle, thickness, makeSmallCaps, dSmallScale, spacing);

                using var positioner = new PositionObjects(text.Plane.Origin, null, null, extrusions, model.TextObjectUseTextCenterToPosition);
                // The extrusions are only previewed here; they are added below only on Success.
                rc = positioner.GetTransform(out var xform);

                List<Extrusion[]> extrusions_list = new List<Extrusion[]>();
                if (!grouping && !model.TextObjectGlyphGrouping)
                {
                    // Without grouping, the previewed extrusions themselves are added.
                    extrusions_list.Add(extrusions);
                }
                else
                {
                    extrusions_list = text.CreateExtrusionsGrouped(dimstyle, dSmallScale, thickness, spacing);
                }
                count = extrusions_list.Count;
                for (i = 0; i < count; i++)
                {
                    using var _attributes = attributes.Duplicate();

                    extrusions = extrusions_list[i];
                    // Glyph groups use the same character-or-index naming as above.
                    if (model.TextObjectGlyphGrouping && 1 < extrusions.Length)
                    {
                        if (count == text.PlainText.Length)
                            _attributes.AddToGroup(doc.Groups.Add($"{text.PlainText[i]}"));
                        else
                            _attributes.AddToGroup(doc.Groups.Add($"{i}"));
                    }
                    if (grouping)
                        _attributes.AddToGroup(text_group_index);

                    // Stuff in user string and do it
                    _attributes.SetUserString("TextObject_String", textString);
                    _attributes.SetUserString("TextObject_Font", fontName);
                    _attributes.SetUserString("TextObject_Height", textHeight);
                    _attributes.SetUserString("TextObject_Bold", fontWeight);
                    _attributes.SetUserString("TextObject_Italic", fontStyle);
                    int numExtrusions = extrusions.Length;
                    // Each extrusion is transformed in place and added only when placement
                    // succeeded.
                    if (Result.Success == rc)
                    {
                        for (j = 0; j < numExtrusions; j++)
                        {
                            extrusions[j].Transform(xform);
                            doc.Objects.AddExtrusion(extrusions[j], _attributes);
                        }
                    }
                }
            }
            return rc;
        }

        /// <summary>
        /// Point getter that draws the geometry following the cursor and turns the picked point
        /// into a placement transform. Any of the three arrays may be null, and only non-null ones
        /// are measured and drawn.
        /// </summary>
        class PositionObjects : GetPoint
        {
            /// <summary>
            /// Recomputed on every mouse move and once more for the final pick. The dynamic draw
            /// uses whatever value is current.
            /// </summary>
            Transform m_xform;
            readonly Curve[] m_curves;
            readonly Brep[] m_breps;
            readonly Extrusion[] m_extrusions;
            readonly bool m_b_use_text_center_for_placement;
            Point3d m_startPt;
            /// <summary>
            /// Union of the bounding boxes of all given pieces, starting from Empty. Its center is
            /// the reference point when center placement is on.
            /// </summary>
            BoundingBox m_bbox;

            /// <summary>
            /// Stores the geometry and collects one combined bounding box from the curves, breps
            /// and extrusions.
            /// </summary>
            public PositionObjects(Point3d startPt, Curve[] curves, Brep[] breps, Extrusion[] extrusions, bool bUseTextCenterForPlacement)
            {
                m_startPt = startPt;
                m_bbox = BoundingBox.Empty;
                m_curves = curves;
                m_breps = breps;
                m_extrusions = extrusions;

                m_b_use_text_center_for_placement = bUseTextCenterForPlacement;

                int i, count;
                if (m_curves != null)
                {
                    count = m_curves.Length;
                    for (i = 0; i < count; i++)
                        m_bbox = BoundingBox.Union(m_bbox, m_curves[i].GetBoundingBox(true));
                }
                if (breps != null)
                {
                    count = breps.Length;
                    for (i = 0; i < count; i++)
                        m_bbox = BoundingBox.Union(m_bbox, breps[i].GetBoundingBox(true));
                }
                if (m_extrusions != null)
                {
                    count = m_extrusions.Length;
                    for (i = 0; i < count; i++)
                        m_bbox = BoundingBox.Union(m_bbox, m_extrusions[i].GetBoundingBox(true));
                }
            }

            /// <summary>
            /// The geometry is built in world coordinates. The reference point (the start point's X
            /// and Y, or the box center's X and Y) is mapped onto the construction plane, and the
            /// translation runs from there to the picked point. A change of basis between the
            /// construction plane and world XY is multiplied in on the right, so it is applied
            /// before the translation. With a world XY plane, start (0,0) and pick (5,3,0), the
            /// move is (5,3,0); center placement with box center (2,1) gives (3,2,0).
            /// </summary>
            public void CalculateTransform(RhinoViewport viewport, Point3d point)
            {
                Plane cplane = viewport.ConstructionPlane();

                Point3d startPoint = cplane.PointAt(m_startPt.X, m_startPt.Y);
                if (m_b_use_text_center_for_placement)
                {
                    startPoint = cplane.PointAt(m_bbox.Center.X, m_bbox.Center.Y);
                }
                Vector3d v = point - startPoint;
                m_xform = Transform.Translation(v);

                Transform t = Transform.ChangeBasis(cplane, Plane.WorldXY);
                m_xform *= t;
            }

            /// <summary>
            /// Updating on each mouse move keeps the preview under the cursor.
            /// </summary>
            protected override void OnMouseMove(GetPointMouseEventArgs e)
            {
                base.OnMouseMove(e);
                CalculateTransform(e.Viewport, e.Point);
            }

            /// <summary>
            /// Draws the geometry in the feedback color, offset by the current transform. Surface
            /// edges are switched on for the preview, and both that setting and the model transform
            /// are restored in reverse order afterwards.
            /// </summary>
            protected override void OnDynamicDraw(GetPointDrawEventArgs e)
            {
                base.OnDynamicDraw(e);

                e.Display.PushModelTransform(m_xform);
                // Saved so the pipeline's edge display is left as it was found.
                bool old_show_surface_edges = e.Display.DisplayPipelineAttributes.ShowSurfaceEdges;
                e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = true;

                int i, count;
                if (m_curves != null)
                {
                    count = m_curves.Length;
                    for (i = 0; i < count; i++)
                        e.Display.DrawCurve(m_curves[i], ApplicationSettings.AppearanceSettings.FeedbackColor);
                }
                if (m_breps != null)
                {
                    count = m_breps.Length;
                    for (i = 0; i < count; i++)
                        e.Display.DrawBrepWires(m_breps[i], ApplicationSettings.AppearanceSettings.FeedbackColor);
                }
                if (m_extrusions != null)
                {
                    count = m_extrusions.Length;
                    for (i = 0; i < count; i++)
                        e.Display.DrawExtrusionWires(m_extrusions[i], ApplicationSettings.AppearanceSettings.FeedbackColor);
                }

                e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = old_show_surface_edges;
                e.Display.PopModelTransform();
            }

            /// <summary>
            /// Runs the interactive pick. On Success it recomputes the transform from the final
            /// point in the picked view's active viewport; otherwise it returns identity along with
            /// the failing result.
            /// </summary>
            public Result GetTransform(out Transform xform)
            {
                xform = Transform.Identity;
                Get();
                Result rc = CommandResult();
                if (rc == Rhino.Commands.Result.Success)
                {
                    CalculateTransform(View().ActiveViewport, Point());
                    xform = m_xform;
                }
                return rc;
            }
        }

        /// <summary>
        /// Lets the user place a text annotation with PositionTextGetpoint. On Success it replaces
        /// the caller's plane with the returned plane and moves its origin to the picked point. On
        /// any other result the plane is unchanged.
        /// </summary>
        static Result PositionText(RhinoDoc doc, ref Plane plane, TextEntity textEntity, DimensionStyle dimensionStyle)
        {
            using (var getterClass = new global::Commands.UI.PositionTextGetpoint(doc, plane, textEntity, dimensionStyle))
            {
                getterClass.SetCommandPrompt(Localization.LocalizeString("Text location", 2115));
                var rc = getterClass.GetTextPosition(out var new_plane);
                if (rc == Result.Success)
                {
                    plane = new_plane;
                    plane.Origin = getterClass.Point();
                }

                return rc;
            }
        }

        /// <summary>
        /// Shows the text panel in a modal command dialog and returns the dialog's result. The
        /// model is updated before the panel is bound to it.
        /// </summary>
        private Result RunInteractiveV9(TextV9ViewModel model)
        {
            model.UpdateDocument();
            var panel = new TextV9Panel(true, false, MakesGeometry) { DataContext = model };
            var win = new CommandDialog { Content = panel, FocusDefaultButtonOnLoad = false };
            panel.SizeDialogToContent(win);
            win.Title = MakesGeometry ? Localization.LocalizeString("Text Object", 1303) : Localization.LocalizeString("Text", 707);
            // Blank or whitespace-only text turns any closing into Cancel, so no empty text
            // reaches ProduceResult.
            win.Closed += delegate
            {
                if (model.TextStringIsNullOrWhiteSpace)
                    win.Result = Result.Cancel;
            };

            return win.ShowModal(RhinoEtoApp.MainWindow);
        }

        /// <summary>
        /// Changes the model's font to the quartet matching a typed name, comparing without regard
        /// to case. The name comes from the option value or, if that is empty, from a prompt.
        /// Nothing changes when the prompt does not return a string, the trimmed name is empty or
        /// equals the current font, or no quartet matches; the last case prints a message.
        /// </summary>
        private void GetFontNameV9(TextV9ViewModel model, string input = null)
        {
            string font_name = input;

            if (string.IsNullOrEmpty(font_name))
            {
                var gs = new GetString();
                gs.SetCommandPrompt(Localization.LocalizeString("Enter new font name", 1507));
                gs.AcceptUndo(false);
                var res = gs.Get();
                if (res != GetResult.String)
                    return;
                font_name = gs.StringResult();
            }
            // Quotes, spaces and tabs are removed from both ends only. For example, a quoted `"My
            // Font"` becomes `My Font`, and its inner space is kept.
            char[] quote_and_whitespace = new[] { '\"', ' ', '\t' };
            font_name = font_name.TrimStart(quote_and_whitespace);
            font_name = font_name.TrimEnd(quote_and_whitespace);
            if (string.IsNullOrEmpty(font_name))
                return;

            if (string.Equals(font_name, model.SelectedFontQuartetName, StringComparison.InvariantCultureIgnoreCase))
                return;

            string quartet = null;
            foreach (var q in model.FontQuartets)
            {
                if (string.Equals(font_name, q.QuartetName, StringComparison.InvariantCultureIgnoreCase)
                    || string.Equals(font_name, q.QuartetName, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Stores the list's spelling, so a name typed in a different case still sets
                    // the exact quartet name.
                    quartet = q.QuartetName;
                    break;
                }
            }
            if (null == quartet)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("{0} is not a valid font name.", 1508), font_name);
                return;
            }

            model.SelectedFontQuartetName = quartet;
        }

        /// <summary>
        /// Item order is what the two alignment index converters below rely on: Left, Center,
        /// Right, Justify.
        /// </summary>
        private List<LocalizeStringPair> GetHorizontalNameList()
        {
            return new List<LocalizeStringPair>
                {
                Localization.LocalizeCommandOptionValue("Left",1545),
                Localization.LocalizeCommandOptionValue("Center",1546),
                Localization.LocalizeCommandOptionValue("Right",1548),
                Localization.LocalizeCommandOptionValue("Justify",1554),
                };
        }

        /// <summary>
        /// Maps an alignment to its position in the horizontal name list. Auto and any unlisted
        /// value fall back to 0, which is Left.
        /// </summary>
        static int IndexFromHorizontalAlignment(TextHorizontalAlignment ha)
        {
            switch (ha)
            {
                // order determined by items added in GetHorizontalNameList() (see above)
                case TextHorizontalAlignment.Left:
                    return 0;
                case TextHorizontalAlignment.Center:
                    return 1;
                case TextHorizontalAlignment.Right:
                    return 2;
                case TextHorizontalAlignment.Justify:
                    return 3;
                case TextHorizontalAlignment.Auto:
                    return 0;
                default:
                    return 0;
                      
            }
        }

        /// <summary>
        /// Reverse of the mapping above. Any index outside 0 to 3 gives Left.
        /// </summary>
        static TextHorizontalAlignment HorizontalAlignmentFromIndex(int idx)
        {
            // order determined by items added in GetHorizontalNameList() (see above)
            switch (idx)
            {
                case 0:
                    return TextHorizontalAlignment.Left;
                case 1:
                    return TextHorizontalAlignment.Center;
                case 2:
                    return TextHorizontalAlignment.Right;
                case 3:
                    return TextHorizontalAlignment.Justify;
                default:
                    return TextHorizontalAlignment.Left;
            }
        }

        /// <summary>
        /// Order Top, Middle, Bottom matches the indexes 0, 1 and 2 that the scripted vertical
        /// alignment handling uses.
        /// </summary>
        private List<LocalizeStringPair> GetVerticalNameList()
        {
            return new List<LocalizeStringPair>
                {
                    Localization.LocalizeCommandOptionValue("Top",1549),
                    Localization.LocalizeCommandOptionValue("Middle",1550),
                    Localization.LocalizeCommandOptionValue("Bottom",1551)
                };
        }

        /// <summary>
        /// Order None, Background, Color matches the mask type index values 0 to 2 copied into the
        /// model.
        /// </summary>
        private List<LocalizeStringPair> GetMaskType()
        {
            return new List<LocalizeStringPair>
                {
                Localization.LocalizeCommandOptionValue("None",1980),
                Localization.LocalizeCommandOptionValue("Background",1981),
                Localization.LocalizeCommandOptionValue("Color",1982)
                };
        }

        /// <summary>
        /// Command-line editor. Each pass builds a new GetString whose options are read from the
        /// current model, so options that depend on a toggle (thickness, small-caps scale, spacing)
        /// appear on the pass after it changes. Choosing an option updates the model and loops
        /// again. It returns Success only after a non-blank string is entered, and Cancel on cancel
        /// or by default.
        /// </summary>
        private Result RunScriptV9(TextV9ViewModel model, RhinoDoc doc)
        {
            Result rc = Result.Cancel;
            GetResult gr = GetResult.NoResult;
            // Local copy used as the Style list's selected index. Changing it here does not change
            // the document's current style.
            int current_dimstyle = doc.DimStyles.CurrentIndex;


            // setting option's values. get results from the user input
            var selectedMaskType = model.SelectedMaskTypeIndex;
            // Mask offset is limited to zero or more. The three mask options are created once,
            // outside the loop, so their values carry over between passes.
            var optionMaskOffset = new OptionDouble(model.MaskOffset, 0, double.MaxValue);
            var etocolor = model.EtoMaskColor;
            // Goes through the ARGB integer to turn the Eto color into a System.Drawing color for
            // the option.
            var etocolorvalue = System.Drawing.Color.FromArgb(etocolor.ToArgb()); // mixing eto and rhino color structs
            var optionMaskColor = new OptionColor(etocolorvalue);

            while (gr != GetResult.Nothing && gr != GetResult.Cancel)
            {
                GetString gs = new GetString();
                gs.SetCommandPrompt(Localization.LocalizeString("Text String", 79));
                gs.AcceptUndo(false);
                gs.AcceptNothing(false);
                // Spaces and hyphens become underscores for display. The chosen index, not this
                // text, is later used to read the original name from AnnotationStyleNames.
                var names = new List<string>(model.AnnotationStyleNames.Count());
                foreach (var n in model.AnnotationStyleNames)
                {
                    var s = n.Replace(' ', '_');
                    s = s.Replace('-', '_');
                    names.Add(s);
                }

                // Options not added on this pass keep -1, so they match no returned option index
                // in the handling below.
                int opt_style = -1, opt_height = -1, opt_rotation = -1, opt_mask = -1, opt_maskMargin = -1, opt_maskColor = -1;
                if (!MakesGeometry)
                {
                    // The style choice is offered only for annotation text and starts at the
                    // current style.
                    opt_style = gs.AddOptionList((string)Localization.LocalizeCommandOptionName("Style", 97), names, current_dimstyle);
                }

                var optionTextHeight = new OptionDouble(model.TextHeight);
                var opt_textHeight = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Height", 99), ref optionTextHeight);

                // Picks a height from the model; the height changes only if the pick succeeds.
                var opt_pickTextHeight = gs.AddOption(Localization.LocalizeCommandOptionName("PickHeight", 3613));

                var optionTextRotation = new OptionDouble(model.TextRotationDegrees);
                var opt_textRotation = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Rotation", 100), ref optionTextRotation);

                if (!MakesGeometry)
                {
                    opt_mask = gs.AddOptionList(Localization.LocalizeCommandOptionName("Mask", 1977), GetMaskType(), model.SelectedMaskTypeIndex);
                    opt_maskMargin = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("MaskMargin", 1978), ref optionMaskOffset);
                    opt_maskColor = gs.AddOptionColor(Localization.LocalizeCommandOptionName("MaskColor", 1979), ref optionMaskColor);
                }

                // The two "Value" pairs label the toggle states; the two plain strings are only
                // used to echo a toggle's new state.
                var localNo = Localization.LocalizeCommandOptionValue("No", 1537);
                var noOption = Localization.LocalizeString("No", 1509);
                var localYes = Localization.LocalizeCommandOptionValue("Yes", 1538);
                var yesOption = Localization.LocalizeString("Yes", 1510);

                int opt_create_geometry = -1,
                  opt_horiz_align = -1,
                  opt_vert_align = -1,
                  opt_thickness = -1;

                var optionTextObjectThickness = new OptionDouble(model.TextObjectThickness);
                int opt_group_output = -1;
                var optionTextObjectGrouping = new OptionToggle(model.TextObjectGrouping, localNo, localYes);
                int opt_group_glyph_output = -1;
                var optionTextObjectGlyphGrouping = new OptionToggle(model.TextObjectGlyphGrouping, localNo, localYes);
                int opt_italic = -1;
                var optionTextItalic = new OptionToggle(model.TextObjectScriptedItalic, localNo, localYes);
                int opt_bold = -1;
                var optionTextBold = new OptionToggle(model.TextObjectScriptedBold, localNo, localYes);
                int opt_allow_single_stroke = -1;
                var optionAllowSingleStroke = new OptionToggle(model.TextObjectAllowSingleStroke, localNo, localYes);
                int opt_make_small_caps = -1;
                var optionMakeSmallCaps = new OptionToggle(model.TextObjectMakeSmallCaps, localNo, localYes);
                int opt_small_caps_scale = -1;
                var optionSmallCapsScale = new OptionDouble(model.TextObjectSmallCapsScale);
                int opt_add_spacing = -1;
                var optionAddSpacing = new OptionToggle(model.TextObjectAddSpacing, localNo, localYes);
                int opt_spacing = -1;
                var optionSpacing = new OptionDouble(model.TextObjectSpacing);
                int opt_use_text_center = -1;
                var optionUseTextCenter = new OptionToggle(model.TextObjectUseTextCenterToPosition, localNo, localYes);
                int opt_font = -1, opt_font_name = -1;
                int opt_apply_kerning = -1;
                var optionUseKerning = new OptionToggle(model.TextObjectUseKerning, localNo, localYes);
                // Geometry-only options: font, style flags, alignment and the geometry settings
                // passed to AddTextObjectResultsToDoc.
                if (MakesGeometry)
                {
                    opt_font = gs.AddOption(Localization.LocalizeCommandOptionName("Font", 1511), new LocalizeStringPair(model.SelectedFontQuartetName, model.SelectedFontQuartetName));
                    // Both font options show the current quartet name, and both are handled by
                    // GetFontNameV9 with the option's string value.
                    opt_font_name = gs.AddOption(Localization.LocalizeCommandOptionName("FontName", 834), new LocalizeStringPair(model.SelectedFontQuartetName, model.SelectedFontQuartetName), true);
                    opt_italic = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("Italic", 1526), ref optionTextItalic);
                    opt_bold = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("Bold", 1527), ref optionTextBold);

                    // Only the first three names are offered, so Justify is not available. The
                    // start index is clamped to 2 and a null alignment counts as Left; for
                    // example, Justify gives 3, which is clamped to 2 (Right).
                    opt_horiz_align = gs.AddOptionList(Localization.LocalizeCommandOptionName("HorizontalAlignment", 1501), GetHorizontalNameList().Take(3).ToList(), Math.Min(2, IndexFromHorizontalAlignment(model.HorizontalAlignment ?? Rhino.DocObjects.TextHorizontalAlignment.Left)));

                    // Bottom (2) is the default. Only a model value equal to Middle or Top changes
                    // it, and a null value keeps Bottom.
                    int default_vert_align = 2;
                    if (model.VerticalAlignment.HasValue)
                    {
                        if ((int)TextVerticalAlignment.Middle == (int)model.VerticalAlignment)
                            default_vert_align = 1;
                        else if ((int)TextVerticalAlignment.Top == (int)model.VerticalAlignment)
                            default_vert_align = 0;
                    }
                    opt_vert_align = gs.AddOptionList(Localization.LocalizeCommandOptionName("VerticalAlignment", 1542), GetVerticalNameList(), default_vert_align);

                    List<LocalizeStringPair> list = new List<LocalizeStringPair>
                    {
                        Localization.LocalizeCommandOptionValue("Curves", 1539),
                        Localization.LocalizeCommandOptionValue("Surfaces", 1540),
                        Localization.LocalizeCommandOptionValue("Solids", 1541)
                    };
                    // The three entries map to output types 0 to 2 in AddTextObjectResultsToDoc.
                    opt_create_geometry = gs.AddOptionList(Localization.LocalizeCommandOptionName("CreateGeometry", 1528), list, model.TextObjectType);
                    // Thickness is offered only when solids are selected.
                    if (2 == model.TextObjectType)
                    {
                        opt_thickness = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Thickness", 1529), ref optionTextObjectThickness);
                    }
                    opt_group_output = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("GroupOutput", 1530), ref optionTextObjectGrouping);
                    opt_group_glyph_output = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("GroupGlyphOutput", 1803), ref optionTextObjectGlyphGrouping);
                    opt_allow_single_stroke = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("AllowSingleStrokeFonts", 1531), ref optionAllowSingleStroke);
                    opt_make_small_caps = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("LowerCaseAsSmallCaps", 1532), ref optionMakeSmallCaps);
                    if (model.TextObjectMakeSmallCaps)
                    {
                        opt_small_caps_scale = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("SmallCapsScale", 1533), ref optionSmallCapsScale);
                    }
                    opt_add_spacing = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("AddSpacing", 1534), ref optionAddSpacing);
                    if (model.TextObjectAddSpacing)
                    {
                        opt_spacing = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Spacing", 1535), ref optionSpacing);
                    }
                    opt_use_text_center = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("UseTextCenterToPosition", 1536), ref optionUseTextCenter);
                    opt_apply_kerning = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("ApplyKerning", 2987), ref optionUseKerning);

                    // The previous text is offered as the default answer.
                    gs.SetDefaultString(m_text_entity.PlainText);
                }

                // A literal string is returned as typed, including spaces, which text content
                // needs.
                gr = gs.GetLiteralString();
                if (gr == GetResult.Option)
                {
                    var option = gs.Option();
                    if (opt_style == option.Index)
                    {
                        // Looks up the original style name by index, because the displayed names
                        // were rewritten with underscores.
                        current_dimstyle = option.CurrentListOptionIndex;
                        var opts = model.AnnotationStyleNames.ToList();
                        string s = opts[current_dimstyle];
                        RhinoApp.WriteLine(Localization.LocalizeString("StyleName: {0}", 93), s);
                        model.ParentDimensionStyleName = s;
                    }
                    else if (opt_textHeight == option.Index)
                    {
                        double d = optionTextHeight.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Height: {0}", 94), d);
                        model.TextHeight = d;
                    }
                    else if (opt_pickTextHeight == option.Index)
                    {
                        double h = 0.0;
                        // The model's height is changed only when a height was picked.
                        if (TextHeightPicker.TryPick(ref h))
                        {
                            model.TextHeight = h;
                        }
                    }
                    else if (opt_textRotation == option.Index)
                    {
                        double d = optionTextRotation.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Rotation: {0}", 95), d);
                        model.TextRotationDegrees = d;
                    }
                    else if (opt_create_geometry == option.Index)
                    {
                        // The list index becomes the output type directly, and the echo names it.
                        model.TextObjectType = option.CurrentListOptionIndex;
                        string what = Localization.LocalizeString("Curves", 1512);
                        if (1 == model.TextObjectType) what = Localization.LocalizeString("Surfaces", 1513);
                        else if (2 == model.TextObjectType) what = Localization.LocalizeString("Solids", 1514);
                        RhinoApp.WriteLine(Localization.LocalizeString("CreateGeometry: {0}", 1515), what);
                    }
                    else if (opt_thickness == option.Index)
                    {
                        model.TextObjectThickness = optionTextObjectThickness.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Thickness: {0}", 1516), model.TextObjectThickness);
                    }
                    else if (opt_group_output == option.Index)
                    {
                        model.TextObjectGrouping = optionTextObjectGrouping.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("GroupOutput: {0}", 1517), model.TextObjectGrouping ? yesOption : noOption);
                    }
                    else if (opt_group_glyph_output == option.Index)
                    {
                        model.TextObjectGlyphGrouping = optionTextObjectGlyphGrouping.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("GroupGlyphOutput: {0}", 1800), model.TextObjectGlyphGrouping ? yesOption : noOption);
                    }
                    else if (opt_allow_single_stroke == option.Index)
                    {
                        model.TextObjectAllowSingleStroke = optionAllowSingleStroke.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("AllowSingleStrokeFonts: {0}", 1518), model.TextObjectAllowSingleStroke ? yesOption : noOption);
                    }
                    else if (opt_make_small_caps == option.Index)
                    {
                        model.TextObjectMakeSmallCaps = optionMakeSmallCaps.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("LowerCaseAsSmallCaps: {0}", 1519), model.TextObjectMakeSmallCaps ? yesOption : noOption);
                    }
                    else if (opt_small_caps_scale == option.Index)
                    {
                        model.TextObjectSmallCapsScale = optionSmallCapsScale.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("SmallCapsScale: {0}", 1520), model.TextObjectSmallCapsScale);
                    }
                    else if (opt_add_spacing == option.Index)
                    {
                        model.TextObjectAddSpacing = optionAddSpacing.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("AddSpacing: {0}", 1521), model.TextObjectAddSpacing ? yesOption : noOption);
                    }
                    else if (opt_apply_kerning == option.Index)
                    {
                        model.TextObjectUseKerning = optionUseKerning.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("ApplyKerning: {0}", 2986), model.TextObjectUseKerning ? yesOption : noOption);
                    }
                    else if (opt_spacing == option.Index)
                    {
                        model.TextObjectSpacing = optionSpacing.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Spacing: {0}", 1522), model.TextObjectSpacing);
                    }
                    else if (opt_use_text_center == option.Index)
                    {
                        model.TextObjectUseTextCenterToPosition = optionUseTextCenter.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("UseTextCenterToPosition: {0}", 1523), model.TextObjectUseTextCenterToPosition ? yesOption : noOption);
                    }
                    else if (opt_font == option.Index || opt_font_name == option.Index)
                    {
                        // An empty option value makes GetFontNameV9 prompt for the name.
                        GetFontNameV9(model, option.StringOptionValue);
                    }

                    else if (opt_italic == option.Index)
                    {
                        model.TextObjectScriptedItalic = optionTextItalic.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Italic: {0}", 1524), model.TextObjectScriptedItalic ? yesOption : noOption);
                    }

                    else if (opt_bold == option.Index)
                    {
                        model.TextObjectScriptedBold = optionTextBold.CurrentValue;
                        RhinoApp.WriteLine(Localization.LocalizeString("Bold: {0}", 1525), model.TextObjectScriptedBold ? yesOption : noOption);
                    }
                    else if (opt_horiz_align == option.Index)
                    {
                        // The echo reads the full name list at the same index; this works because
                        // the offered names are its first three entries.
                        model.HorizontalAlignment = HorizontalAlignmentFromIndex(option.CurrentListOptionIndex);
                        RhinoApp.WriteLine(Localization.LocalizeString("HorizontalAlignment: {0}", 608), GetHorizontalNameList()[option.CurrentListOptionIndex].ToString());
                    }
                    else if (opt_vert_align == option.Index)
                    {
                        // Indexes outside 0 to 2 fall through without changing the model.
                        switch (option.CurrentListOptionIndex)
                        {
                            case 0:
                                model.VerticalAlignment = TextVerticalAlignment.Top;
                                RhinoApp.WriteLine(Localization.LocalizeString("VerticalAlignment: {0}", 1035), GetVerticalNameList()[option.CurrentListOptionIndex].ToString());
                                break;
                            case 1:
                                model.VerticalAlignment = TextVerticalAlignment.Middle;
                                RhinoApp.WriteLine(Localization.LocalizeString("VerticalAlignment: {0}", 1036), GetVerticalNameList()[option.CurrentListOptionIndex].ToString());
                                break;
                            case 2:
                                model.VerticalAlignment = TextVerticalAlignment.Bottom;
                                RhinoApp.WriteLine(Localization.LocalizeString("VerticalAlignment: {0}", 1037), GetVerticalNameList()[option.CurrentListOptionIndex].ToString());
                                break;
                        }
                    }

                    else if (opt_mask == option.Index)
                    {
                        // Copies the list index straight into the model; any other index is
                        // ignored.
                        switch (option.CurrentListOptionIndex)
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
                    else if (opt_maskMargin == option.Index)
                    {
                        model.MaskOffset = optionMaskOffset.CurrentValue;
                    }
                    else if (opt_maskColor == option.Index)
                    {
                        // Converts the option color back to Eto for the model.
                        model.EtoMaskColor = optionMaskColor.CurrentValue.ToEto();
                    }
                }
                else if (gr == GetResult.String)
                {
                    // The string is echoed before the blank check. Whitespace-only input keeps the
                    // loop running.
                    string str = gs.StringResult();
                    RhinoApp.WriteLine(Localization.LocalizeString("Text string: {0}", 96), str);
                    if (!string.IsNullOrWhiteSpace(str))
                    {
                        // A typed two-character backslash-n sequence becomes a real line break, so
                        // "A\nB" sets two lines. Setting gr to Nothing ends the loop with Success.
                        str = str.Replace("\\n", "\n");
                        m_text_entity.RichText = str;
                        gr = GetResult.Nothing;
                        rc = Result.Success;
                    }
                }
                else if (gr == GetResult.Cancel)
                {
                    rc = Result.Cancel;
                }

            }
            // Cancel unless a non-blank string was accepted.
            return rc;
        }
    }
}
