#pragma warning disable 1591
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;
using Rhino.UI;

namespace Commands.Commands.GeometricTolerance
{
  public class GeometricToleranceCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("GeometricTolerance");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The symbol font is checked before the dialog opens, so the user never fills in a frame
      // that could not be drawn.
      if (!Commands.GeometricTolerance.GeometricTolerance.IsFontAvailable())
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Geometric tolerance font missing.", 2794));
        return Result.Failure;
      }

      // Without an active view the frame is placed relative to world XY. Otherwise the active
      // construction plane is used.
      var cPlane = Plane.WorldXY;
      var activeView = doc.Views.ActiveView;
      if (activeView != null)
        cPlane = activeView.ActiveViewport.ConstructionPlane();

      var viewModel = new GeometricToleranceViewModel();
      var dialog = new GeometricToleranceDialog(viewModel);
      var rc = dialog.ShowModal(RhinoEtoApp.MainWindow);
      if (rc != Result.Success)
        return rc;
      // An empty string means the dialog produced no frame content. That counts as nothing to do
      // rather than a failure.
      var gtText = viewModel.ToString();
      if (string.IsNullOrEmpty(gtText))
        return Result.Nothing;

      // The entity is built on world XY. Its real plane is only assigned after the user picks a
      // location, which keeps the preview transforms relative to a known starting frame.
      var textEntity = CreateGeometricTolerance(doc, gtText, Plane.WorldXY, out var dimStyle);
      if (textEntity == null || dimStyle == null)
        return Result.Failure;

      // The entity is added to the document only when positioning succeeds. On cancel nothing is
      // added, and the caller still receives Success.
      var result = PositionTolerance(doc, ref cPlane, textEntity, dimStyle);
      if (result == Result.Success)
      {
        textEntity.Plane = cPlane;
        doc.Objects.AddGeometricTolerance(textEntity);
      }

      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Create a new non-leader text entity and associated dimension style.
    /// </summary>
    /// <param name="doc">Document to use.</param>
    /// <param name="text">The text value for the text entity.</param>
    /// <param name="plane">The plane of the text entity.</param>
    /// <param name="dimStyle">The dimension style that was created.</param>
    /// <returns>If successful, the new TextEntity object; null otherwise.</returns>
    private TextEntity CreateGeometricTolerance(RhinoDoc doc, string text, Plane plane, out DimensionStyle dimStyle)
    {
      dimStyle = null;
      if (null == doc || string.IsNullOrEmpty(text))
        return null;

      dimStyle = FindOrCreateDimStyle(doc);
      if (dimStyle == null)
        return null;

      return TextEntity.Create(text, plane, dimStyle, false, 0, 0);
    }

    private DimensionStyle FindOrCreateDimStyle(RhinoDoc doc)
    {
      // Use the current dimstyle if it is a geometric tolerance type of dim style
      if (doc != null)
      {
        // An existing style whose font is the tolerance font is reused before any new style is
        // made, so repeated runs do not pile up duplicate styles.
        var current = doc.DimStyles.Current;
        if (current != null && current.Font.IsGeometricToleranceFont)
          return current;

        // Look for existing geometric tolerance non-deleted dimension style
        foreach (var ds in doc.DimStyles)
        {
          // Deleted styles and reference styles (from linked or worksession files) are never
          // reused, because new annotations could not own them.
          if (!ds.IsDeleted && !ds.IsReference && ds.Font.IsGeometricToleranceFont)
            return ds;
        }

        // Make up a unique name for our new style (e.g. Geometric Tolerance, 
        // Geometric Tolerance 2, etc.)
        var exists = false;
        // The root name counts as taken only when a live, non-reference style already uses it. The
        // match ignores case.
        foreach (var ds in doc.DimStyles)
        {
          if (!ds.IsDeleted && !ds.IsReference && ds.Name.Equals(GeometricTolerance.RootDimStyleName, StringComparison.OrdinalIgnoreCase))
          {
            exists = true;
            break;
          }
        }

        // Example: if "Geometric Tolerance" exists, GetUnusedStyleName derives a different free
        // name. Otherwise the root name is used as is.
        var name = exists
          ? doc.DimStyles.GetUnusedStyleName(GeometricTolerance.RootDimStyleName)
          : GeometricTolerance.RootDimStyleName;

        // Look for one of the built in *SYSTEM-Geometric Tolerance Root* styles
        DimensionStyle st = null;
        // The first built-in style that uses the tolerance font becomes the template for the new
        // style.
        foreach (var ds in doc.DimStyles.BuiltInStyles)
        {
          if (ds.Font.IsGeometricToleranceFont)
          {
            st = ds;
            break;
          }
        }

        if (null != st)
        {
          // Duplicate the builtin geometric tolerance root style
          st.Name = name;
          // The scale is forced to 1.0 so the new style starts from the template's size regardless
          // of its stored scale.
          st.DimensionScale = 1.0;

          // A negative index means the add failed. The method then falls through and returns null.
          var index = doc.DimStyles.Add(st, false);
          if (index >= 0)
            return doc.DimStyles[index];
        }
      }

      return null;
    }

    /// <summary>
    /// Handle taking user input for the position of the tolerance. 
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="textEntity"></param>
    /// <param name="dimensionStyle"></param>
    /// <returns>The command result from the user.</returns>
    Result PositionTolerance(RhinoDoc doc, ref Plane plane, 
                             TextEntity textEntity,
                             DimensionStyle dimensionStyle)
    {
      // The getter is disposed on every path, including cancel.
      using (var tolPointGetter = new GetTolerancePoint(doc, plane, textEntity, dimensionStyle))
      {
        tolPointGetter.SetCommandPrompt(Localization.LocalizeString("Geometric tolerance location", 2795));
        var rc = tolPointGetter.GetTextPosition(out Plane newPlane);
        if (rc == Result.Success)
        {
          plane = newPlane;
          // The returned plane carries rotation from the transforms. Its origin is reset to the
          // exact picked point.
          plane.Origin = tolPointGetter.Point();
        }
        return rc;
      }
    }
  }

  /// <summary>
  /// This point getter previews the frame under the cursor and yields the final placement plane.
  /// </summary>
  class GetTolerancePoint : GetPoint
  {
    /// <summary>
    /// The transformation that will get applied to the text. It represents
    /// the user's input.
    /// </summary>
    Transform m_text_xform;

    /// <summary>
    /// Just the rotation transforms to perform on the text. No translations.
    /// This is applied first so the translations can by applied on top of this.
    /// </summary>
    readonly Transform m_base_text_xform;

    readonly TextEntity m_text;
    readonly DimensionStyle m_dimension_style;

    public GetTolerancePoint(RhinoDoc doc, Plane plane, 
                             TextEntity text, 
                             DimensionStyle dimensionStyle)
    {
      m_text = text;
      m_dimension_style = dimensionStyle;

      // Make a cached copy of the text rotation transformation
      Plane target = new Plane (plane);

      RhinoViewport vp = (View() ?? doc.Views.ActiveView)?.ActiveViewport;
      double dimscale = AnnotationBase.GetDimensionScale(doc, dimensionStyle, vp);
      // This transform is rotation and scale only, computed once for the view's dimension scale.
      // Mouse moves then add translation on top of it.
      m_base_text_xform = m_text.GetTextTransform(dimscale, m_dimension_style);

      // Figure out the user-driven transform from the original text plane
      // to the target. Right now it's just the rotation transformation,
      // but as the user moves the mouse, we will start adding the translation
      // as well.
      m_text_xform = Transform.PlaneToPlane(m_text.Plane, target);
    }

    protected override void OnMouseMove (GetPointMouseEventArgs e)
    {
      base.OnMouseMove (e);
      // The target is rebuilt on every move from the viewport's construction plane at the cursor.
      // The base transform is applied first, then the world XY to target mapping.
      var target = new Plane(e.Viewport.ConstructionPlane());
      target.Origin = e.Point;

      Transform trans_to_target = Transform.PlaneToPlane(Plane.WorldXY, target);
      m_text_xform = Transform.Multiply (trans_to_target, m_base_text_xform);

    }

    protected override void OnDynamicDraw (GetPointDrawEventArgs e)
    {
      base.OnDynamicDraw (e);
      e.Display.DrawText (m_text, ApplicationSettings.AppearanceSettings.FeedbackColor, m_text_xform);
    }

    public Result GetTextPosition(out Plane plane)
    {
      // The plane starts as world XY, so transforming it by the accumulated transform yields the
      // placement frame directly.
      plane = new Plane(Plane.WorldXY);
      Get();
      var rc = CommandResult();
      if (rc == Rhino.Commands.Result.Success)
      {
        // Calculate the text rotation about the users plane normal
        Transform rot = Transform.Rotation(
          -m_text.TextRotationRadians,
          plane.ZAxis,
          Point3d.Origin);
        // With this multiplication order, the rotation acts before the placement transform.
        m_text_xform = m_text_xform * rot;
        plane.Transform(m_text_xform);
      }
      return rc;
    }
  }

  /// <summary>
  /// Interactively edit a Geometric Tolerance.
  /// </summary>
  [CommandStyle(Style.DoNotRepeat)]
  public class GeometricToleranceEditCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("GeometricToleranceEdit");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (!Commands.GeometricTolerance.GeometricTolerance.IsFontAvailable())
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Geometric tolerance font missing.", 2796));
        return Result.Failure;
      }

      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Geometric tolerance to edit", 2797));
      go.SetCustomGeometryFilter(GeometricToleranceGeometryFilter);
      // Reference objects and whole groups are excluded, so the pick is always a single editable
      // object.
      go.ReferenceObjectSelect = false;
      go.GroupSelect = false;
      go.Get();
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var objRef = go.Object(0);
      var textObj = objRef.Object() as TextObject;

      // The object is checked again after the filter, because the selected object must be a text
      // object flagged as a tolerance before its geometry is edited.
      if (textObj == null || !textObj.IsGeometricTolerance)
        return Result.Failure;

      var textEntity = textObj.TextGeometry;
      if (textEntity == null)
        return Result.Failure;

      var content = textEntity.PlainText;
      // A frame with no plain text has nothing to parse, so the edit is refused.
      if (string.IsNullOrEmpty(content))
        return Result.Failure;

      var viewModel = new GeometricToleranceViewModel();
      // Parse existing content
      viewModel.TryParsePlainText(content);

      var dialog = new GeometricToleranceDialog(viewModel);

      var rc = dialog.ShowModal(RhinoEtoApp.MainWindow);
      if (rc != Result.Success)
        return rc;

      // Get new plain text
      var gtText = viewModel.ToString();
      if (string.IsNullOrEmpty(gtText))
        return Result.Nothing;

      // Compare
      if (content.Equals(gtText, StringComparison.OrdinalIgnoreCase))
        return Result.Cancel;

      // Rich text is regenerated from the plain string. Any formatting in the old rich text is
      // replaced.
      textEntity.RichText = AnnotationBase.PlainTextToRtf(gtText);
      // The edit reaches the document only through this commit.
      textObj.CommitChanges();
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Filter out all but Geometric Tolerance objects.
    /// </summary>
    /// <returns>If the rhObject represents a Geometric Tolerance object returns true.</returns>
    bool GeometricToleranceGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
    {
      // filter out all but geometric tolerance objects
      if (rhObject != null && rhObject is TextObject textObject && textObject.IsGeometricTolerance)
        return true;
      return false;
    }
  }
}
