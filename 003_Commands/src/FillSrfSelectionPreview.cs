using System;
using System.Runtime.CompilerServices;
using Rhino.Display;
using Rhino.Geometry;

internal class FillSrfSelectionPreview : DisplayConduit, IDisposable
{
    public FillSrfSelectionPreview(FillSrfViewModel viewModel) => this.ViewModel = viewModel;

    public FillSrfViewModel ViewModel { get; }

    public void Dispose() => this.Enabled = false;

    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    private void DrawCurve(DrawEventArgs e, FillSrfViewModel.ObjRefContinuity item)
    {
        Curve curve = item.ObjRef.Curve();
        if (curve is not null)
        {
            // Negative results show as I, others as G plus the number, so 1 shows G1.
            int continuity = FillSrfViewModel.GetContinuity(item.Continuity);
            // Domain midpoint, not arc-length midpoint: a domain of 0 to 4 gives t = 2.
            double t = curve.Domain.Mid;
            Point3d p = curve.PointAt(t);
            string s = continuity >= 0 ? $"G{continuity}" : "I";
            e.Display.DrawDot(p, s);
        }
    }

    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    private void DrawPoint(DrawEventArgs e, FillSrfViewModel.ObjRefContinuity item)
    {
        Point pt = item.ObjRef.Point();
        if (pt is not null)
        {
            e.Display.DrawDot(pt.Location, "I");
        }
    }

    protected override void DrawOverlay(DrawEventArgs e)
    {
        foreach (var item in this.ViewModel.BoundaryConstraints)
        {
            this.DrawCurve(e, item);
        }
        foreach (var item in this.ViewModel.InternalConstraints)
        {
            this.DrawCurve(e, item);
        }
        foreach (var item in this.ViewModel.PointConstraints)
        {
            this.DrawPoint(e, item);
        }
    }
}
