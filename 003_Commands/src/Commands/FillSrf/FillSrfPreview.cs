/*
 * Draws the fill-surface patch held by the view model into Rhino viewports as a display conduit.
 * The constructor subscribes to the view model's property changes and replays a VisualAnalysisMode
 * change at once, so the four analysis flags match the view model from the start. Each frame,
 * CalculateBoundingBox widens the view bounds to include the patch. PostDrawObjects draws only for
 * the view model's document and only while Preview is on. DrawPatch picks either one analysis
 * drawing or a shaded draw, then may overlay wires in the highlight color, and shaded materials
 * are cached per document serial number.
 */
using Rhino;
using Rhino.Display;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Commands.Commands.FillSrf;

internal class FillSrfPreview : DisplayConduit, IDisposable
{
  public FillSrfViewModel ViewModel { get; }

  /// <summary>
  /// Holds one display material per document runtime serial number; an entry is rebuilt whenever
  /// the requested color differs from its diffuse color.
  /// </summary>
  private Dictionary<uint, DisplayMaterial> _docMaterials = new();

  /// <summary>
  /// At most one of these four flags is true at a time, because each compares the same mode id with
  /// a different constant; all four are false when no mode is reported.
  /// </summary>
  private bool Zebra { get; set; }
  private bool Emap { get; set; }
  private bool Curvature { get; set; }
  private bool DraftAngle { get; set; }

  public FillSrfPreview(FillSrfViewModel viewModel)
  {
    ViewModel = viewModel ?? throw new ArgumentNullException(nameof(viewModel));
    ViewModel.PropertyChanged += OnViewModelPropertyChanged;
    // Replaying the change here sets the flags from the view model's current state before the
    // first draw, instead of waiting for the next change.
    OnViewModelPropertyChanged(
      ViewModel,
      new PropertyChangedEventArgs(nameof(ViewModel.VisualAnalysisMode)));
  }

  private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
  {
    if (e.PropertyName == nameof(ViewModel.VisualAnalysisMode))
    {
      // This is a try-style call: when it returns false no analysis mode is active, and the else
      // branch clears every flag.
      if (ViewModel.VisualAnalysisMode(out var mode))
      {
        Zebra = mode.Id == Rhino.Display.VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
        Emap = mode.Id == Rhino.Display.VisualAnalysisMode.RhinoEmapAnalysisModeId;
        Curvature = mode.Id == Rhino.Display.VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId;
        DraftAngle = mode.Id == Rhino.Display.VisualAnalysisMode.RhinoDraftAngleAnalysisModeId;
      }
      else
      {
        Emap = Curvature = DraftAngle = Zebra = false;
      }
    }
  }

  /// <summary>
  /// Returns null when the pipeline or document is missing, and DrawPatch then skips the shaded
  /// draw. Example: drawing in red and then in white for the same document replaces the cached red
  /// material with a new white one.
  /// </summary>
  private DisplayMaterial Material(DisplayPipeline p, RhinoDoc doc, System.Drawing.Color color)
  {
    if (p is null || doc is null)
    {
      return null;
    }

    if (!_docMaterials.TryGetValue(doc.RuntimeSerialNumber, out var material)
      || material.Diffuse != color)
    {
      material = p.SetupDisplayMaterial(color);
      _docMaterials[doc.RuntimeSerialNumber] = material;
    }

    return material;
  }

  /// <summary>
  /// Disposing only disables the conduit, so Rhino stops calling its draw overrides.
  /// </summary>
  public void Dispose()
  {
    Enabled = false;
  }

  protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
  {
    base.CalculateBoundingBox(e);

    // The patch is added to the bounds only under the CanSelect and Preview conditions, and a null
    // patch contributes an empty box.
    if (ViewModel is not null && ViewModel.CanSelect && ViewModel.Preview)
    {
      var bbox = ViewModel?.Patch?.GetBoundingBox(false) ?? Rhino.Geometry.BoundingBox.Empty;

      e.IncludeBoundingBox(bbox);
    }
  }

  [MethodImpl(MethodImplOptions.AggressiveInlining)]
  private void DrawPatch(DrawEventArgs e)
  {
    if (ViewModel is not null && ViewModel.CanSelect && ViewModel.Patch is not null)
    {
        var color = ViewModel.Document.Layers.CurrentLayer.Color;
        // Only pure black (0,0,0) is replaced with white before it is used for analysis or
        // shading; a near-black color such as (1,0,0) passes through unchanged.
        if (color.R == 0 && color.G == 0 && color.B == 0) 
        { 
            color = System.Drawing.Color.White; 
        }
        var selectcolor = Rhino.ApplicationSettings.ChooseOneObjectSettings.HighlightColor;
        // Wires are drawn by default, and each analysis branch overrides this with the matching
        // application setting for showing isocurves.
        var drawcrv = true;

        //Analysis
        if (Zebra) 
        { 
            e.Display.DrawZebraPreview(ViewModel.Patch, color);
            drawcrv = Rhino.ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves;
        }
        else if (Emap)
        { 
            e.Display.DrawEmapPreview(ViewModel.Patch, color);
            drawcrv = Rhino.ApplicationSettings.EmapAnalysisSettings.ShowIsoparams;
        }
        else if (Curvature)
        { 
            e.Display.DrawCurvaturePreview(ViewModel.Patch, color);
            drawcrv = Rhino.ApplicationSettings.CurvatureAnalysisSettings.ShowIsoCurves;
        }
        else if (DraftAngle)
        { 
            e.Display.DrawDraftAnglePreview(ViewModel.Patch, color);
            drawcrv = Rhino.ApplicationSettings.DraftAngleAnalysisSettings.ShowIsoCurves;
        }

        //Preview
        else if (e.Display.DisplayPipelineAttributes.ShadingEnabled)
        {
            // The shaded preview is reached only when no analysis flag is set and the current
            // display mode shades; in wireframe only the wires below appear.
            var material = Material(e.Display, e.RhinoDoc, color);
            if (material is not null)
            {
                e.Display.DrawBrepShaded(ViewModel.Patch, material);
            }
        }

        if (drawcrv)
        {
            // Depth testing is turned off so the wires draw over other geometry, and this push
            // must stay paired with the pop below.
            e.Display.PushDepthTesting(false);
            // A single-surface patch also gets its surface drawn in the highlight color with
            // density 0; every patch gets its brep wires with density -1.
            if (ViewModel.Patch.Surfaces.Count == 1)
            {
                e.Display.DrawSurface(ViewModel.Patch.Surfaces[0], selectcolor, 0);
            }
            e.Display.DrawBrepWires(ViewModel.Patch, selectcolor, -1);
            e.Display.PopDepthTesting();
        }
    }
  }

  [MethodImpl(MethodImplOptions.AggressiveInlining)]
  private void DrawCurveDot(DrawEventArgs e, ObjRefContinuity item)
  {
    // Compares the frame's document with the constraint's document; a constraint whose ObjRef has
    // no document compares unequal.
    var sd = e.RhinoDoc.RuntimeSerialNumber == item.ObjRef.Document?.RuntimeSerialNumber;
  }

  protected override void PostDrawObjects(DrawEventArgs e)
  {
    // Frames drawn for any document other than the view model's are ignored, so the patch shows
    // only in that document's views.
    if (e.RhinoDoc.RuntimeSerialNumber != ViewModel.Document.RuntimeSerialNumber)
    {
      return;
    }

    if (ViewModel.Preview)
    {
      DrawPatch(e);
    }
  }

  protected override void DrawOverlay(DrawEventArgs e)
  {
    var normalColor = Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor;
    // Each constraint in AllConstraints is handed to DrawCurveDot during the overlay pass.
    foreach (var item in ViewModel.AllConstraints)
    {
      DrawCurveDot(e, item);
    }
  }
}
