/*
 * Builds a draft mesh from the selected meshes, surfaces, polysurfaces and extrusions. The input
 * is meshed and moved into the frame of the active construction plane, then sampled onto a height
 * grid that keeps the highest surface at each node. DraftDilate spreads each height outward,
 * dropping it by the cotangent of the draft angle per unit of plan distance, so no slope on the
 * grid is steeper than the draft allows. BuildPart contours that grid just above the base level
 * into a top surface and, optionally, a flat bottom that joins it at the parting boundary. The
 * work runs on a worker task while the UI thread polls a shared ProgressState, and Escape cancels
 * through a token.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;
using Rhino.Input.Custom;
using Rhino.Geometry.Intersect;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Command)]
  public class TestDraftMesh : Command
  {
    /// <summary>
    /// Option values kept on the command instance, so each run starts from the previous run's
    /// choices; they are written back only after a successful selection.
    /// </summary>
    double m_draft_degrees = 15;
    int m_samples = 800;
    bool m_solid = true;
    int m_reduce_percent = 0;

    public override string EnglishName => "TestDraftMesh";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var view = doc.Views.ActiveView;
      if (view == null) return Rhino.Commands.Result.Failure;
      var cplane = view.ActiveViewport.ConstructionPlane();
      if (!cplane.IsValid) return Rhino.Commands.Result.Failure;

      var go = new GetObject();
      go.SetCommandPrompt("Select objects to build a draft mesh from");
      go.GeometryFilter = ObjectType.Mesh | ObjectType.Surface | ObjectType.Brep | ObjectType.PolysrfFilter | ObjectType.Extrusion;
      go.SubObjectSelect = false;

      // The option ranges bound the inputs: draft 0 to 60 degrees, samples 10 to 2000, reduction 0
      // to 95 percent.
      var draftOpt = new Rhino.Input.Custom.OptionDouble(m_draft_degrees, 0.0, 60.0);
      var sampOpt = new Rhino.Input.Custom.OptionInteger(m_samples, 10, 2000);
      var solidOpt = new Rhino.Input.Custom.OptionToggle(m_solid, "No", "Yes");
      var reduceOpt = new Rhino.Input.Custom.OptionInteger(m_reduce_percent, 0, 95);
      GetResult gr;
      // GetMultiple returns Option whenever the user changes an option, so the loop re-registers
      // the options and asks again until objects are picked or the prompt is cancelled.
      do
      {
        go.ClearCommandOptions();
        go.AddOptionDouble("DraftAngle", ref draftOpt);
        go.AddOptionInteger("Samples", ref sampOpt);
        go.AddOptionToggle("Solid", ref solidOpt);
        go.AddOptionInteger("MeshReductionPercent", ref reduceOpt);
        // At least one object is required, and a maximum of 0 means there is no upper limit.
        gr = go.GetMultiple(1, 0);
      } while (gr == GetResult.Option);
      if (gr != GetResult.Object) return Rhino.Commands.Result.Cancel;
      m_draft_degrees = draftOpt.CurrentValue;
      m_samples = sampOpt.CurrentValue;
      m_solid = solidOpt.CurrentValue;
      m_reduce_percent = reduceOpt.CurrentValue;

      // Breps are meshed with render-quality settings; mesh inputs are used as they are.
      var mp = MeshingParameters.QualityRenderMesh;
      var srcMeshes = new List<Mesh>();
      var srcBreps = new List<Brep>();
      foreach (var oref in go.Objects())
        GatherInput(oref, srcMeshes, srcBreps);
      if (srcMeshes.Count == 0 && srcBreps.Count == 0)
      {
        RhinoApp.WriteLine("No meshable geometry in the selection.");
        return Rhino.Commands.Result.Nothing;
      }

      // These locals are written by the worker task and read only after it has completed.
      Mesh resultMesh = null;
      int nxOut = 0, nyOut = 0;
      int beforeFaces = 0, violations = 0;
      double worstDraft = 90;
      bool didReduce = false;
      string failMsg = null;
      long tMesh = 0, tRaster = 0, tDilate = 0, tBuild = 0, tReduce = 0;

      var prog = new ProgressState();
      var cts = new CancellationTokenSource();
      // The Escape handler cancels the token. It is removed in the finally block, so it cannot
      // fire after the command ends.
      EventHandler escHandler = (s, e) => cts.Cancel();
      RhinoApp.EscapeKeyPressed += escHandler;
      StatusBar.ShowProgressMeter(0, 100, "Building Draft Mesh", true, true);
      try
      {
        var token = cts.Token;
        var work = Task.Run(() =>
        {
          prog.Label = "Meshing Input...";
          var sw = Stopwatch.StartNew();
          var src = new Mesh();
          foreach (var m in srcMeshes) src.Append(m);
          if (srcBreps.Count > 0)
          {
            var bag = new ConcurrentBag<Mesh>();
            int done = 0;
            // Breps are meshed in parallel into a ConcurrentBag, so the order in which their
            // meshes are appended can vary between runs. Progress covers 0 to 15 percent; for
            // example, with 4 breps and 2 done it reports 15*2/4 = 7.
            Parallel.ForEach(srcBreps, new ParallelOptions { CancellationToken = token }, b =>
            {
              var ms = Mesh.CreateFromBrep(b, mp);
              if (ms != null)
                foreach (var m in ms)
                  if (m != null && m.Faces.Count > 0) bag.Add(m);
              prog.Percent = (int)(15 * Interlocked.Increment(ref done) / (double)srcBreps.Count);
            });
            foreach (var m in bag) src.Append(m);
          }
          prog.Percent = 15;
          tMesh = sw.ElapsedMilliseconds; sw.Restart();
          // A cancel during Parallel.ForEach surfaces as OperationCanceledException there; this
          // check covers a cancel that arrives just after the loop.
          token.ThrowIfCancellationRequested();
          if (src.Faces.Count == 0) { failMsg = "No meshable geometry in the selection."; return; }

          // t2p maps the construction plane onto world XY, so the plane normal becomes +Z and
          // heights can be read as Z; t2w maps grid points back.
          var t2p = Transform.PlaneToPlane(cplane, Plane.WorldXY);
          var t2w = Transform.PlaneToPlane(Plane.WorldXY, cplane);
          src.Transform(t2p);
          var bbox = src.GetBoundingBox(true);
          if (!bbox.IsValid) { failMsg = "Invalid Bounding Box."; return; }

          double spanX = bbox.Max.X - bbox.Min.X;
          double spanY = bbox.Max.Y - bbox.Min.Y;
          double zRange = bbox.Max.Z - bbox.Min.Z;
          double maxSpan = Math.Max(spanX, spanY);
          if (maxSpan <= RhinoMath.ZeroTolerance) { failMsg = "Selection has no in-plane extent."; return; }

          // slope is the drop in height per unit of horizontal distance, cot(draft). At 15 degrees
          // it is about 3.732. A draft of 0 gives infinity, which means no dilation.
          double slope = (m_draft_degrees > 0) ? 1.0 / Math.Tan(RhinoMath.ToRadians(m_draft_degrees)) : double.PositiveInfinity;
          // The grid is widened by the horizontal reach of a full-height wall at the draft angle,
          // plus 4% of the larger span. For example, with zRange 10, draft 15 and a span of 100,
          // the margin is 10/3.732 + 4, about 6.68.
          double expand = ((double.IsInfinity(slope) ? 0 : zRange / slope) + 0.04 * maxSpan);
          double xmin = bbox.Min.X - expand, xmax = bbox.Max.X + expand;
          double ymin = bbox.Min.Y - expand, ymax = bbox.Max.Y + expand;
          double spanXg = xmax - xmin, spanYg = ymax - ymin;
          // The longer side gets about m_samples nodes. For example, a 200-unit span with 800
          // samples gives a pitch of 200/799 and nx = 800.
          double pitch = Math.Max(spanXg, spanYg) / (m_samples - 1);
          int nx = Math.Max(2, (int)Math.Round(spanXg / pitch) + 1);
          int ny = Math.Max(2, (int)Math.Round(spanYg / pitch) + 1);
          // Caps the grid at 4 million nodes by shrinking both counts to three quarters on each
          // pass.
          while ((long)nx * ny > 4000000)
          {
            nx = Math.Max(2, nx * 3 / 4);
            ny = Math.Max(2, ny * 3 / 4);
          }
          // dx and dy are recomputed from the final counts, so the last node lands exactly on xmax
          // and ymax; they can differ slightly from pitch.
          double dx = spanXg / (nx - 1), dy = spanYg / (ny - 1);
          double baseZ = bbox.Min.Z;
          nxOut = nx; nyOut = ny;

          prog.Label = string.Format(CultureInfo.InvariantCulture, "Sampling {0}x{1} Grid...", nx, ny);

          // Nodes that no face covers stay at baseZ, which BuildPart treats as outside the part.
          var plain = new double[ny * nx];
          for (int i = 0; i < plain.Length; i++) plain[i] = baseZ;
          Rasterize(src, plain, nx, ny, xmin, ymin, dx, dy, f => prog.Percent = 15 + (int)(25 * f), token);
          tRaster = sw.ElapsedMilliseconds; sw.Restart();

          double[] draft;
          if (m_draft_degrees > 0)
          {
            prog.Label = string.Format(CultureInfo.InvariantCulture, "Drafting Walls to {0:0.##}°...", m_draft_degrees);
            draft = DraftDilate(plain, nx, ny, dx, dy, slope, f => prog.Percent = 40 + (int)(30 * f), token);
          }
          else
          {
            draft = (double[])plain.Clone();
          }
          // The outer ring of nodes is forced to baseZ, so every contour closes inside the grid
          // and the boundary cells yield crossings.
          for (int i = 0; i < nx; i++) { draft[i] = baseZ; draft[(ny - 1) * nx + i] = baseZ; }
          for (int j = 0; j < ny; j++) { draft[j * nx] = baseZ; draft[j * nx + nx - 1] = baseZ; }
          tDilate = sw.ElapsedMilliseconds; sw.Restart();

          prog.Label = "Meshing Parting Boundary..."; prog.Percent = 70;
          // BuildPart returns the mesh already in world coordinates via t2w.
          var part = BuildPart(draft, nx, ny, xmin, ymin, dx, dy, baseZ, zRange, m_solid, t2w);
          if (part == null || part.Faces.Count == 0) { failMsg = "Failed to find the parting boundary."; return; }
          prog.Percent = 88;
          tBuild = sw.ElapsedMilliseconds; sw.Restart();
          token.ThrowIfCancellationRequested();

          int reduceTarget = 0;
          beforeFaces = part.Faces.Count;
          if (m_reduce_percent > 0 && beforeFaces > 8)
          {
            prog.Label = string.Format(CultureInfo.InvariantCulture, "Reducing Mesh {0}%...", m_reduce_percent);
            // For example, 10000 faces at 30% gives a target of 7000. The target never drops below
            // 4, and reduction is skipped for 8 faces or fewer.
            reduceTarget = Math.Max(4, (int)Math.Round(beforeFaces * (1.0 - m_reduce_percent / 100.0)));
          }
          // didReduce is set only when Reduce reports success, and normals are rebuilt after the
          // topology changes.
          if (reduceTarget > 0 && reduceTarget < beforeFaces && part.Reduce(reduceTarget, true, 10, true))
          {
            part.RebuildNormals();
            didReduce = true;
          }

          prog.Percent = 98; tReduce = sw.ElapsedMilliseconds;
          // The check runs on the final world-space mesh, using the construction plane's Z axis as
          // the pull direction.
          violations = CountDraftViolations(part, cplane.ZAxis, m_draft_degrees, out worstDraft);
          resultMesh = part;
          prog.Percent = 100;
        }, token);
        // The UI thread polls the shared progress state. RhinoApp.Wait lets Rhino process events
        // so the Escape key and meter updates get through while the task runs.
        while (!work.IsCompleted)
        {
          StatusBar.UpdateProgressMeter(prog.Percent, true);
          RhinoApp.SetCommandPrompt( prog.Label + "  Esc to cancel");
          RhinoApp.Wait();
          Thread.Sleep(20);
        }

        // Cancellation is checked before IsFaulted, so a cancel reports Cancel however the task
        // ended.
        if (cts.IsCancellationRequested) { RhinoApp.WriteLine("Cancelled."); return Rhino.Commands.Result.Cancel; }
        if (work.IsFaulted) { RhinoApp.WriteLine("Failed - " + (work.Exception?.GetBaseException().Message ?? "unknown error") + "."); return Rhino.Commands.Result.Failure; }
        // Failures found inside the task, such as no geometry, are reported as Nothing rather than
        // Failure.
        if (failMsg != null) { RhinoApp.WriteLine(failMsg); return Rhino.Commands.Result.Nothing; }
        if (resultMesh == null) return Rhino.Commands.Result.Failure;
        if (doc.Objects.AddMesh(resultMesh) == Guid.Empty) return Rhino.Commands.Result.Failure;
        doc.Views.Redraw();

        var sb = new StringBuilder();
        sb.AppendFormat(CultureInfo.InvariantCulture,
          "{0}x{1} Samples, {2:0.##}° Draft, {3} Faces{4}",
          nxOut, nyOut, m_draft_degrees, resultMesh.Faces.Count, m_solid ? " (closed solid)" : "");
        if (didReduce)
          sb.AppendFormat(CultureInfo.InvariantCulture, ", reduced {0}% from {1}", m_reduce_percent, beforeFaces);
        RhinoApp.WriteLine(sb.Append('.').ToString());
        RhinoApp.WriteLine(string.Format(CultureInfo.InvariantCulture,
                "  Timing: mesh {0}ms, sample {1}ms, draft {2}ms, build {3}ms, reduce {4}ms.", tMesh, tRaster, tDilate, tBuild, tReduce));
        if (violations > 0)
          RhinoApp.WriteLine(string.Format(CultureInfo.InvariantCulture,
            "  Warning: {0} face(s) below the draft angle after reduction (worst {1:0.##}°); lower ReducePercent to recover.", violations, worstDraft));
        return Rhino.Commands.Result.Success;
      }
      finally
      {
        // Runs on every exit path, so the escape handler, progress meter and token source never
        // outlive the command.
        RhinoApp.EscapeKeyPressed -= escHandler;
        StatusBar.HideProgressMeter();
        cts.Dispose();
      }
    }

    /// <summary>
    /// Draws every face into the height grid, splitting each quad along its A–C diagonal. It checks
    /// for cancel and reports progress about every n/50 faces.
    /// </summary>
    static void Rasterize(Mesh mesh, double[] h, int nx, int ny, double xmin, double ymin, double dx, double dy, Action<double> onProgress, CancellationToken token)
    {
      var v = mesh.Vertices.ToPoint3dArray();
      var faces = mesh.Faces;
      int n = faces.Count;
      int step = Math.Max(1, n / 50);
      for (int fi = 0; fi < n; fi++)
      {
        var f = faces[fi];
        RasterTri(v[f.A], v[f.B], v[f.C], h, nx, ny, xmin, ymin, dx, dy);
        if (f.IsQuad)
          RasterTri(v[f.A], v[f.C], v[f.D], h, nx, ny, xmin, ymin, dx, dy);
        if (fi % step == 0)
        {
          token.ThrowIfCancellationRequested();
          onProgress?.Invoke(fi / (double)n);
        }
      }
    }

    /// <summary>
    /// Turns the triangle into grid-index coordinates. It visits the nodes inside the triangle's
    /// clamped bounding box and keeps the larger of the stored height and the interpolated Z, so
    /// the grid ends up holding the upper envelope of the mesh.
    /// </summary>
    static void RasterTri(Point3d p0, Point3d p1, Point3d p2,
                          double[] h, int nx, int ny, double xmin, double ymin, double dx, double dy)
    {
      double gx0 = (p0.X - xmin) / dx, gy0 = (p0.Y - ymin) / dy;
      double gx1 = (p1.X - xmin) / dx, gy1 = (p1.Y - ymin) / dy;
      double gx2 = (p2.X - xmin) / dx, gy2 = (p2.Y - ymin) / dy;
      // den is twice the signed area of the triangle in plan. Triangles with almost no plan area,
      // such as vertical walls, are skipped; the faces next to them cover the same nodes.
      double den = (gx1 - gx0) * (gy2 - gy0) - (gx2 - gx0) * (gy1 - gy0);
      if (Math.Abs(den) < 1e-12) return;
      double inv = 1.0 / den;
      // Ceiling and floor limit the loop to whole nodes that can lie inside the triangle, clamped
      // to the grid.
      int x0 = Math.Max(0, (int)Math.Ceiling(Math.Min(gx0, Math.Min(gx1, gx2))));
      int x1 = Math.Min(nx - 1, (int)Math.Floor(Math.Max(gx0, Math.Max(gx1, gx2))));
      int y0 = Math.Max(0, (int)Math.Ceiling(Math.Min(gy0, Math.Min(gy1, gy2))));
      int y1 = Math.Min(ny - 1, (int)Math.Floor(Math.Max(gy0, Math.Max(gy1, gy2))));
      for (int j = y0; j <= y1; j++)
      {
        for (int i = x0; i <= x1; i++)
        {
          // These are barycentric weights. Dividing by the signed den makes them correct for
          // either winding, and nodes on an edge (weight 0) count as inside.
          double w0 = ((gx1 - i) * (gy2 - j) - (gx2 - i) * (gy1 - j)) * inv;
          double w1 = ((gx2 - i) * (gy0 - j) - (gx0 - i) * (gy2 - j)) * inv;
          double w2 = 1.0 - w0 - w1;
          if (w0 < 0 || w1 < 0 || w2 < 0) continue;
          double z = w0 * p0.Z + w1 * p1.Z + w2 * p2.Z;
          int ix = j * nx + i;
          if (z > h[ix]) h[ix] = z;
        }
      }
    }

    /// <summary>
    /// Computes g[p] = max over sources q of h[q] - s*dist(p,q) by propagating, for each node, the
    /// source node that gave it its best value (sI and sJ hold that source's row and column).
    /// Forward and backward sweeps pass sources between neighbours. Because g starts as a copy of
    /// h, heights only rise.
    /// </summary>
    static double[] DraftDilate(double[] h, int nx, int ny, double dx, double dy, double s,
                                Action<double> onProgress, CancellationToken token)
    {
      var g = (double[])h.Clone();
      int nTotal = nx * ny;
      var sI = new int[nTotal];
      var sJ = new int[nTotal];
      // i is the row and j the column here. A node takes its neighbour's source if that source,
      // lowered by s times its true distance, beats the node's current value. For example, a
      // source of 10 at 2 units with s = 3.732 gives 2.536.
      void Relax(int i, int j, int from)
      {
        int cur = i * nx + j;
        int si = sI[from], sj = sJ[from];
        double dyp = (i - si) * dy, dxp = (j - sj) * dx;
        double val = h[si * nx + sj] - s * Math.Sqrt(dyp * dyp + dxp * dxp);
        if (val > g[cur]) { g[cur] = val; sI[cur] = si; sJ[cur] = sj; }
      }
      // Sweeps one row left to right and then right to left, so sources travel along the whole row
      // in one call.
      void Row(int y)
      {
        for (int k = 1; k < nx; k++) Relax(y, k, y * nx + k - 1);
        for (int k = nx - 2; k >= 0; k--) Relax(y, k, y * nx + k + 1);
      }
      for (int j = 0; j < ny; j++)
        for (int i = 0; i < nx; i++) { int ix = j * nx + i; sI[ix] = j; sJ[ix] = i; }
      // There are two passes of ny rows each, and progress is reported about 50 times across them.
      int total = 2 * ny, done = 0;
      int step = Math.Max(1, total / 50);
      // The downward pass takes sources from the three nodes of the row above, then sweeps the
      // row.
      for (int j = 0; j < ny; j++)
      {
        if (j > 0)
          for (int i = 0; i < nx; i++)
          {
            int from = (j - 1) * nx;
            Relax(j, i, from + i);
            if (i > 0) Relax(j, i, from + i - 1);
            if (i < nx - 1) Relax(j, i, from + i + 1);
          }
        Row(j);
        if (++done % step == 0) { token.ThrowIfCancellationRequested(); onProgress?.Invoke(done / (double)total); }
      }
      // The upward pass mirrors the downward one, taking sources from the row below.
      for (int j = ny - 1; j >= 0; j--)
      {
        if (j < ny - 1)
          for (int i = 0; i < nx; i++)
          {
            int from = (j + 1) * nx;
            Relax(j, i, from + i);
            if (i > 0) Relax(j, i, from + i - 1);
            if (i < nx - 1) Relax(j, i, from + i + 1);
          }
        Row(j);
        if (++done % step == 0) { token.ThrowIfCancellationRequested(); onProgress?.Invoke(done / (double)total); }
      }
      return g;
    }

    /// <summary>
    /// A marching-squares contour at level: each cell with any corner above it becomes a polygon
    /// made of its inside corners at grid height and its edge crossings at baseZ. The polygons are
    /// fan-triangulated. The caches (-1 means not created) let neighbouring cells share vertices.
    /// </summary>
    static Mesh BuildPart(double[] g, int nx, int ny, double xmin, double ymin, double dx, double dy,
                          double baseZ, double zRange, bool solid, Transform toWorld)
    {
      // The level sits just above the base, so nodes left at baseZ count as outside. For example,
      // zRange 10 gives eps 0.001.
      double eps = Math.Max(zRange * 1e-4, RhinoMath.ZeroTolerance);
      double level = baseZ + eps;
      var mesh = new Mesh();
      int nCells = nx * ny;
      var topCorner = new int[nCells];
      var botCorner = solid ? new int[nCells] : null;
      for (int i = 0; i < nCells; i++) { topCorner[i] = -1; if (solid) botCorner[i] = -1; }
      // xCross holds one slot per edge between columns i and i+1 on row j, indexed j*(nx-1)+i.
      // yCross holds one slot per edge between rows j and j+1 on column i, indexed j*nx+i.
      var xCross = new int[ny * (nx - 1)];
      var yCross = new int[(ny - 1) * nx];
      for (int i = 0; i < xCross.Length; i++) xCross[i] = -1;
      for (int i = 0; i < yCross.Length; i++) yCross[i] = -1;
      var topPoly = new List<int>(8);
      var botPoly = solid ? new List<int>(8) : null;
      int TopCorner(int i, int j) { int k = i * nx + j; if (topCorner[k] < 0) topCorner[k] = mesh.Vertices.Add(LocalToWorld(xmin + j * dx, ymin + i * dy, Math.Max(g[k], baseZ), toWorld)); return topCorner[k]; }
      int BotCorner(int i, int j) { int k = i * nx + j; if (botCorner[k] < 0) botCorner[k] = mesh.Vertices.Add(LocalToWorld(xmin + j * dx, ymin + i * dy, baseZ, toWorld)); return botCorner[k]; }
      int Cross(int iP, int jP, int iQ, int jQ, int[] cache, int ci)
      {
        if (cache[ci] < 0)
        {
          double gp = g[iP * nx + jP], gq = g[iQ * nx + jQ];
          // Only called when one end is above level and the other is not, so gq - gp is nonzero.
          // The fraction is clamped to the edge.
          double a = (level - gp) / (gq - gp);
          if (a < 0) a = 0; else if (a > 1) a = 1;
          double x = xmin + jP * dx + a * (jQ - jP) * dx;
          double y = ymin + iP * dy + a * (iQ - iP) * dy;
          cache[ci] = mesh.Vertices.Add(LocalToWorld(x, y, baseZ, toWorld));
        }
        return cache[ci];
      }
      // Adds the start corner if it is inside, then a crossing if the edge changes side. Bottom
      // polygons share the crossing vertices, so the top and bottom meet at the parting boundary.
      void Edge(bool uin, int ui, int uj, bool vin, int vi, int vj, int[] cache, int ci)
      {
        if (uin) { topPoly.Add(TopCorner(ui, uj)); if (solid) botPoly.Add(BotCorner(ui, uj)); }
        if (uin != vin) { int t = Cross(ui, uj, vi, vj, cache, ci); topPoly.Add(t); if (solid) botPoly.Add(t); }
      }
      for (int j = 0; j < ny - 1; j++)
      {
        for (int i = 0; i < nx - 1; i++)
        {
          bool a = g[j * nx + i] > level, b = g[j * nx + i + 1] > level;
          bool c = g[(j + 1) * nx + i + 1] > level, d = g[(j + 1) * nx + i] > level;
          if (!a && !b && !c && !d) continue;
          topPoly.Clear(); botPoly?.Clear();
          // Corners go a, b, c, d, counter-clockwise in plan, so the top faces face +Z of the
          // plane. Bottom faces are added with reversed order.
          Edge(a, j, i, b, j, i + 1, xCross, j * (nx - 1) + i);
          Edge(b, j, i + 1, c, j + 1, i + 1, yCross, j * nx + i + 1);
          Edge(c, j + 1, i + 1, d, j + 1, i, xCross, (j + 1) * (nx - 1) + i);
          Edge(d, j + 1, i, a, j, i, yCross, j * nx + i);
          for (int k = 1; k + 1 < topPoly.Count; k++)
            mesh.Faces.AddFace(topPoly[0], topPoly[k], topPoly[k + 1]);
          if (solid)
            for (int k = 1; k + 1 < botPoly.Count; k++)
              mesh.Faces.AddFace(botPoly[0], botPoly[k + 1], botPoly[k]);
        }
      }
      mesh.Vertices.CullUnused();
      mesh.Compact();
      mesh.Normals.ComputeNormals();
      if (solid)
      {
        // UnifyNormals makes the face orientations agree. A closed mesh with negative volume faces
        // inward and is flipped.
        mesh.UnifyNormals();
        if (mesh.IsClosed && mesh.Volume() < 0)
          mesh.Flip(true, true, true);
        mesh.Normals.ComputeNormals();
      }
      return mesh;
    }

    static Point3d LocalToWorld(double lx, double ly, double lz, Transform toWorld)
    {
      var p = new Point3d(lx, ly, lz);
      p.Transform(toWorld);
      return p;
    }

    /// <summary>
    /// Returns the number of faces whose draft relative to pull is below draftDeg minus 0.5
    /// degrees. worstDraftDeg gets the smallest draft found. |n·pull| is the sine of a face's
    /// draft, so a flat face counts as 90. For example, a 15-degree draft counts faces below 14.5
    /// degrees.
    /// </summary>
    static int CountDraftViolations(Mesh mesh, Vector3d pull, double draftDeg, out double worstDraftDeg)
    {
      worstDraftDeg = 90;
      // A draft of 0 or a zero pull vector skips the check and reports 90.
      if (draftDeg <= 0 || !pull.Unitize()) return 0;
      mesh.FaceNormals.ComputeFaceNormals();
      double threshSin = Math.Sin(RhinoMath.ToRadians(Math.Max(0.0, draftDeg - 0.5)));
      int count = 0;
      var fn = mesh.FaceNormals;
      for (int i = 0; i < fn.Count; i++)
      {
        var nrm = fn[i];
        double d = Math.Abs(nrm.X * pull.X + nrm.Y * pull.Y + nrm.Z * pull.Z);
        if (d > 1) d = 1;
        double deg = RhinoMath.ToDegrees(Math.Asin(d));
        if (deg < worstDraftDeg) worstDraftDeg = deg;
        if (d < threshSin) count++;
      }
      return count;
    }

    /// <summary>
    /// Copies the geometry, or converts it to a new brep, so that transforming it later leaves the
    /// document objects untouched. The Extrusion case must come before Surface because Extrusion
    /// derives from Surface. Any other geometry falls back to the object's existing meshes.
    /// </summary>
    static void GatherInput(ObjRef oref, List<Mesh> meshes, List<Brep> breps)
    {
      var geo = oref.Geometry();
      switch (geo)
      {
        case Mesh m: meshes.Add(m.DuplicateMesh()); break;
        case Brep b: breps.Add((Brep)b.Duplicate()); break;
        case Extrusion e: { var b = e.ToBrep(); if (b != null) breps.Add(b); break; }
        case Surface s: { var b = s.ToBrep(); if (b != null) breps.Add(b); break; }
        default:
          {
            var rm = oref.Object()?.GetMeshes(MeshType.Any);
            if (rm != null)
              foreach (var m in rm)
                if (m != null && m.Faces.Count > 0) meshes.Add(m.DuplicateMesh());
            break;
          }
      }
    }

    /// <summary>
    /// Written by the worker task and read by the polling loop; volatile makes each new value
    /// visible across the two threads.
    /// </summary>
    private sealed class ProgressState
    {
      public volatile int Percent;
      public volatile string Label = "";
    }
  }
}
