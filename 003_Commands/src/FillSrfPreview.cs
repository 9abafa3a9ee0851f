/*
 * Keeps a display conduit that previews the view model's patch in the viewports of the view
 * model's document. The conduit listens to the view model's PropertyChanged event so it can keep a
 * cached Zebra flag. It widens the scene bounding box to fit the patch and draws the patch after
 * normal objects, as a zebra, shaded or wire image. In the overlay pass it enables and repositions
 * the track button of each constraint. Dispose only switches the conduit off.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.Display;
using Rhino.UI;

internal class FillSrfPreview : DisplayConduit, IDisposable
{
    Dictionary<uint, DisplayMaterial> _docMaterials = new Dictionary<uint, DisplayMaterial>();
    System.Drawing.Color blue = Eto.Drawing.Color.Parse("#FF74C0FC").ToSystemDrawing();

    public FillSrfPreview(FillSrfViewModel viewModel)
    {
        ViewModel = viewModel ?? throw new ArgumentNullException(nameof(viewModel));
        ViewModel.PropertyChanged += OnViewModelPropertyChanged;
    }

    private void OnViewModelPropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        // Only a "Zebra" change refreshes the cached flag, so DrawPatch does not ask the view
        // model on every frame.
        if (e.PropertyName == "Zebra")
        {
            Zebra = ViewModel.Zebra(false, out _);
        }
    }

    public FillSrfViewModel ViewModel { get; }

    bool Zebra { get; set; }

    /// <summary>
    /// Caches one display material per document serial number and rebuilds it when the cached
    /// diffuse differs from the requested colour. For example, a first call for a document creates
    /// the material, and a later call with the same colour reuses it. Returns null when the
    /// pipeline or document is missing, and DrawPatch then skips drawing.
    /// </summary>
    DisplayMaterial Material(DisplayPipeline p, RhinoDoc doc, System.Drawing.Color color)
    {
        if (p == null || doc == null)
            return null;

        if (!_docMaterials.TryGetValue(doc.RuntimeSerialNumber, out var m) || m.Diffuse != color)
        {
            m = p.SetupDisplayMaterial(color);
            _docMaterials[doc.RuntimeSerialNumber] = m;
        }
        return m;
    }

    public void Dispose()
    {
        Enabled = false;
    }

    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
        base.CalculateBoundingBox(e);
        // The patch box joins the scene bounds only while it is shown, so the viewport's clipping
        // planes don't cut the preview. GetBoundingBox(false) asks for the fast, possibly looser
        // box.
        if (ViewModel is not null && ViewModel.CanSelect && ViewModel.Preview)
        {
            var bbox = ViewModel?.Patch?.GetBoundingBox(false) ?? Rhino.Geometry.BoundingBox.Empty;
            e.IncludeBoundingBox(bbox);
        }
    }

    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    void DrawPatch(DrawEventArgs e)
    {
        if (ViewModel is not null && ViewModel.CanSelect && ViewModel.Patch is not null)
        {
            var color = blue;
            var showIsoCurves = true;

            // In zebra mode the wires follow the user's zebra setting for iso curves. Otherwise
            // the patch is shaded only when the pipeline shades, and the wires are always drawn.
            if (Zebra)
            {
                e.Display.DrawZebraPreview(ViewModel.Patch, color);
                showIsoCurves = ApplicationSettings.ZebraAnalysisSettings.ShowIsoCurves;
            }
            else if (e.Display.DisplayPipelineAttributes.ShadingEnabled)
            {
                var dm = Material(e.Display, e.RhinoDoc, color);
                // Returning here also skips the wires, so without a material nothing is drawn.
                if (dm == null) return;
                e.Display.DrawBrepShaded(ViewModel.Patch, dm);
            }

            if (showIsoCurves)
            {
                e.Display.DrawBrepWires(ViewModel.Patch, color);
            }
        }
    }

    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    void DrawCurveDot(DrawEventArgs e, FillSrfViewModel.ObjRefContinuity item)
    {
        // A constraint picked in another document is left alone. Otherwise its track button is
        // enabled and moved to its current track point.
        if (e.RhinoDoc.RuntimeSerialNumber != item.ObjRef.Document?.RuntimeSerialNumber) return;
        item.GButton.Enabled = true;
        item.GButton.UpdateTrackPoint();
    }

    /// <summary>
    /// Draws the patch preview. This is a conduit function.
    /// Called after non-highlighted objects are drawn.
    /// </summary>
    protected override void PostDrawObjects(DrawEventArgs e)
    {
        // Conduits run for every open document, so drawing is limited to the view model's own
        // document.
        if (e.RhinoDoc.RuntimeSerialNumber != ViewModel.Document.RuntimeSerialNumber) return;
        if (ViewModel.Preview)
            DrawPatch(e);
    }

    protected override void DrawOverlay(DrawEventArgs e)
    {
        var color = ApplicationSettings.AppearanceSettings.SelectedObjectColor;
        // Every constraint is visited, and DrawCurveDot skips those that belong to another
        // document.
        foreach (var item in ViewModel.AllConstraints)
        {
            DrawCurveDot(e, item);
        }
    }
}
