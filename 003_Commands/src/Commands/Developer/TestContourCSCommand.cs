/*
 * Cuts the selected geometry with a stack of parallel planes and adds the resulting section
 * curves, points and, optionally, hatches to the document. RunCommand collects objects and
 * options, and GatherInputs and Classify sort the geometry into meshes, breps, curves and point
 * clouds. It then builds the planes and runs ComputeContours on a worker thread while the UI
 * thread polls for Esc. BuildOutputItems turns the per-plane SectionResult lists into OutItem
 * records, which are added one plane at a time and optionally grouped per plane. When history
 * recording is on, the inputs and options go into a HistoryRecord, and ReplayHistory reruns the
 * same gather, plane, compute and build chain, matching new items to earlier outputs through a key
 * user string.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

using RhinoMesh = Rhino.Geometry.Mesh;
using RhinoObject = Rhino.DocObjects.RhinoObject;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Registered as a hidden command; its option values persist between runs through the Settings
  /// keys read at the start of RunCommand.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestContourCSCommand : Command
  {
    // History schema version. Bump to invalidate recordings made with the
    // old layout (replay returns false and the command simply won't replay).
    private const int HistoryVersion = 20260629;

    // UserString baked onto every recorded output item so replay can reuse
    // the existing object at that key (preserving its GUID) instead of
    // appending a new one — see ReplayHistory below.
    private const string KeyName = "TestContourCS:key";

    public override string EnglishName => LOC.COMMANDNAME("TestContourCS");

    /// <summary>
    /// Runs in five stages: pick objects, pick the plane base and direction, enter the spacing,
    /// compute in parallel, then add the results. Any getter result other than the expected object,
    /// point or number ends the command early. The three option toggles are added to every getter,
    /// so the user can flip them at any prompt, and their final values are saved only after the
    /// spacing is accepted.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // ---- persisted option toggles (restored by command settings) ------
      bool bAssignProperties = Settings.GetBool("AssignProperties", false);
      // The toggle maps false to CurvesOnly and true to All, so hatches are produced only when
      // this is true; likewise AssignProperties false means ByCurrentLayer.
      bool bOutputAll        = Settings.GetBool("Output", false);
      // The settings key is "bGroupObjects" while the prompt option is GroupObjectsByContourPlane;
      // the SetBool call below must use the same key for the value to come back next run.
      bool bGroupObjects     = Settings.GetBool("bGroupObjects", false);
      double interval        = Settings.GetDouble("Interval", 1.0);

      var optAssignProperties = new OptionToggle(bAssignProperties, "ByCurrentLayer", "ByInputObject");
      var optOutput           = new OptionToggle(bOutputAll, "CurvesOnly", "All");
      var optGroupObjects     = new OptionToggle(bGroupObjects, "No", "Yes");

      // ================================================================ 1. select objects
      var go = new GetObject();
      // Points and point sets are accepted because loose points are gathered into one cloud and
      // clouds are sectioned by proximity; instance references are exploded later into their
      // parts.
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Surface
                        | Rhino.DocObjects.ObjectType.Brep
                        | Rhino.DocObjects.ObjectType.Extrusion
                        | Rhino.DocObjects.ObjectType.SubD
                        | Rhino.DocObjects.ObjectType.Curve
                        | Rhino.DocObjects.ObjectType.Point
                        | Rhino.DocObjects.ObjectType.PointSet
                        | Rhino.DocObjects.ObjectType.Mesh
                        | Rhino.DocObjects.ObjectType.InstanceReference;
      go.SubObjectSelect = false;
      // Picking one member of a group selects the whole group, and objects selected before the
      // command starts are accepted too.
      go.GroupSelect = true;
      go.EnablePreSelect(true, true);

      ObjRef[] objRefs;
      // Choosing an option returns GetResult.Option, so the loop re-adds the options and prompts
      // again with the toggled values until objects are picked or the user cancels.
      while (true)
      {
        go.ClearCommandOptions();
        go.SetCommandPrompt("Select objects for contours");
        go.AddOptionToggle("AssignProperties", ref optAssignProperties);
        go.AddOptionToggle("Output", ref optOutput);
        go.AddOptionToggle("GroupObjectsByContourPlane", ref optGroupObjects);

        // Requires at least one object, with no upper limit.
        var getRes = go.GetMultiple(1, 0);
        if (getRes == GetResult.Option)
          continue;
        if (getRes != GetResult.Object)
          return go.CommandResult();
        break;
      }

      objRefs = go.Objects();
      var meshes = new List<RhinoMesh>();
      var meshSrc = new List<SourceInfo>();
      var breps = new List<Brep>();
      var brepSrc = new List<SourceInfo>();
      var curves = new List<Curve>();
      var curveSrc = new List<SourceInfo>();
      var clouds = new List<PointCloud>();
      var cloudSrc = new List<SourceInfo>();

      // Null references from the pick become null objects, which GatherInputs skips.
      GatherInputs(
        objRefs.Select(o => o?.Object()),
        meshes, meshSrc, breps, brepSrc, curves, curveSrc, clouds, cloudSrc
      );

      // A selection made only of geometry that Classify ignores ends here with Result.Nothing,
      // before any point prompt.
      if (meshes.Count == 0 && breps.Count == 0 && curves.Count == 0 && clouds.Count == 0)
        return Result.Nothing;

      // ================================================================ 2. contour plane definition
      Point3d basePt;
      Vector3d normal;
      bool bLimitRange = false;
      Point3d endPt = Point3d.Origin;
      using (var gp = new GetPoint())
      {
        // The first pass offers a Range option; once it is chosen, idxRange becomes -1 so the
        // option is no longer shown and the prompt asks for a range start instead. Range cannot be
        // switched back off at this prompt.
        while (true)
        {
          gp.ClearCommandOptions();
          gp.SetCommandPrompt(bLimitRange ? "Contour range start point" : "Contour plane base point");
          int idxRange = bLimitRange ? -1 : gp.AddOption("Range");
          gp.AddOptionToggle("AssignProperties", ref optAssignProperties);
          gp.AddOptionToggle("Output", ref optOutput);
          gp.AddOptionToggle("GroupObjectsByContourPlane", ref optGroupObjects);

          var res = gp.Get();
          if (res == GetResult.Point)
          {
            basePt = gp.Point();
            break;
          }
          if (res == GetResult.Option)
          {
            if (!bLimitRange)
            {
              int opt = gp.OptionIndex();
              if (opt == idxRange)
                bLimitRange = true;
            }
            continue;
          }
          return Result.Cancel;
        }
      }

      using (var gp = new GetPoint())
      {
        // The second point sets both the plane normal (the direction from the base point) and, in
        // Range mode, the far end of the contour span.
        gp.SetCommandPrompt(bLimitRange ? "End of contour range perpendicular to contour planes" : "Direction perpendicular to contour planes");
        gp.SetBasePoint(basePt, true);
        gp.DrawLineFromPoint(basePt, true);
        gp.AddOptionToggle("AssignProperties", ref optAssignProperties);
        gp.AddOptionToggle("Output", ref optOutput);
        gp.AddOptionToggle("GroupObjectsByContourPlane", ref optGroupObjects);

        while (true)
        {
          var res = gp.Get();
          if (res == GetResult.Point)
          {
            endPt = gp.Point();
            break;
          }
          if (res == GetResult.Option)
            continue;
          return Result.Cancel;
        }
        normal = endPt - basePt;
        // Unitize fails for a zero-length vector, which happens when the second point equals the
        // base point, so no degenerate planes are built.
        if (!normal.Unitize())
          return Result.Cancel;
      }

      // ================================================================ 3. interval
      using (var gn = new GetNumber())
      {
        gn.SetCommandPrompt("Distance between contours");
        gn.SetDefaultNumber(interval);
        // The inclusive lower limit still lets 0 be entered; the check below rejects it, because a
        // zero spacing would divide by zero in BuildContourPlanes and ComputePlaneK.
        gn.SetLowerLimit(0.0, true);
        gn.AddOptionToggle("AssignProperties", ref optAssignProperties);
        gn.AddOptionToggle("Output", ref optOutput);
        gn.AddOptionToggle("GroupObjectsByContourPlane", ref optGroupObjects);

        while (true)
        {
          var res = gn.Get();
          if (res == GetResult.Number)
          {
            interval = gn.Number();
            break;
          }
          if (res == GetResult.Option)
            continue;
          return Result.Cancel;
        }
        if (interval <= 0.0)
          return Result.Cancel;
      }

      // The toggles are read only after every prompt, since any of them may have changed the
      // values.
      bAssignProperties = optAssignProperties.CurrentValue;
      bOutputAll        = optOutput.CurrentValue;
      bGroupObjects     = optGroupObjects.CurrentValue;
      Settings.SetBool("AssignProperties", bAssignProperties);
      Settings.SetBool("Output", bOutputAll);
      Settings.SetBool("bGroupObjects", bGroupObjects);
      Settings.SetDouble("Interval", interval);

      // contour plane origins span the full extent of the union bbox
      var bbox = BoundingBox.Empty;
      // Accurate boxes are unioned; the result stays invalid only if no input contributed a valid
      // box.
      foreach (var m in meshes) bbox.Union(m.GetBoundingBox(true));
      foreach (var b in breps) bbox.Union(b.GetBoundingBox(true));
      foreach (var c in curves) bbox.Union(c.GetBoundingBox(true));
      foreach (var cd in clouds) bbox.Union(cd.GetBoundingBox(true));
      if (!bbox.IsValid)
        return Result.Nothing;

      // In Range mode the planes run from basePt toward endPt and the box is ignored; otherwise
      // they cover the box's extent along the normal.
      var planes = BuildContourPlanes(bbox, basePt, normal, interval, bLimitRange, endPt);
      if (planes.Count == 0)
        return Result.Nothing;

      double tol = doc.ModelAbsoluteTolerance;

      // ================================================================ 4. compute (off UI thread)
      var cts = new CancellationTokenSource();
      // The handler is detached in the finally block so it does not outlive this run.
      EventHandler onEscape = (s, e) => cts.Cancel();
      RhinoApp.EscapeKeyPressed += onEscape;
      try
      {
        RhinoApp.SetCommandPrompt(string.Format("Contouring {0} planes... (press Esc to cancel)", planes.Count));

        var token = cts.Token;
        // The worker only reads duplicated geometry and does not touch the document, so it can run
        // on a pool thread. The same token stops both Task.Run and the parallel loop inside.
        var computeTask = Task.Run(
          () => ComputeContours(planes, meshes, meshSrc, breps, brepSrc,
                                curves, curveSrc, clouds, cloudSrc, tol, token),
          token);

        // Polls instead of blocking so the UI thread keeps pumping messages through RhinoApp.Wait,
        // which is what lets the Esc event fire; the 10 ms sleep stops the loop from spinning.
        while (!computeTask.IsCompleted && !cts.IsCancellationRequested)
        {
          RhinoApp.Wait();
          Thread.Sleep(10);
        }

        // Cancellation is checked before fault status, so an Esc press returns Cancel even if the
        // worker is still unwinding from its own cancellation exception.
        if (cts.IsCancellationRequested)
        {
          RhinoApp.WriteLine("TestContourCS cancelled.");
          return Result.Cancel;
        }
        if (computeTask.IsFaulted)
        {
          RhinoApp.WriteLine("TestContourCS failed: " + computeTask.Exception?.GetBaseException().Message);
          return Result.Failure;
        }

        // ================================================================ 5. apply (undoable)
        var sectionsPerPlane = computeTask.Result;
        int currentLayer = doc.Layers.CurrentLayerIndex;
        // Gives each plane its integer step from basePt. These steps go into the output keys, so a
        // plane keeps the same key when the plane list is rebuilt on replay.
        var planeK = ComputePlaneK(planes, basePt, normal, interval);
        var items = BuildOutputItems(doc, sectionsPerPlane, planeK,
                                     bAssignProperties, bOutputAll, currentLayer, tol);

        // Record replayable history (see ReplayHistory). Skipped when history
        // recording is off or there are no input objects.
        HistoryRecord hist = null;
        if (ApplicationSettings.HistorySettings.RecordingEnabled && objRefs.Length > 0)
        {
          hist = new HistoryRecord(this, HistoryVersion);
          WriteContourHistory(hist, objRefs, basePt, endPt, interval,
                              bAssignProperties, bOutputAll, bGroupObjects, bLimitRange);
        }

        int added = 0;
        int p0 = 0;
        // Items come ordered by plane because BuildOutputItems walks the planes in order, so each
        // plane's items form one contiguous run. This loop adds one run at a time with the history
        // record attached, selects the new objects and groups them when more than one was added.
        // Example: Plane values 0,0,1,3,3 give runs of 2, 1 and 2 items, so with grouping on, two
        // groups are created.
        while (p0 < items.Count)
        {
          int plane = items[p0].Plane;
          var groupIds = new List<Guid>();
          int q = p0;
          while (q < items.Count && items[q].Plane == plane)
          {
            Guid id = AddOutItem(doc, items[q], hist);
            // An add that fails returns Guid.Empty and is not counted, selected or grouped.
            if (id != Guid.Empty)
            {
              added++;
              doc.Objects.Select(id, true);
              groupIds.Add(id);
            }
            q++;
          }
          if (bGroupObjects && groupIds.Count > 1)
            doc.Groups.Add(groupIds);
          p0 = q;
        }

        // The plane count includes planes that cut nothing.
        RhinoApp.WriteLine("TestContourCS: added {0} object(s) from {1} plane(s).", added, planes.Count);
        doc.Views.Redraw();
        return Result.Success;
      }
      finally
      {
        RhinoApp.EscapeKeyPressed -= onEscape;
      }
    }

    // ------------------------------------------------------------------
    // contour computation (parallel across planes, no UI / no doc mutation)
    // ------------------------------------------------------------------
    static List<SectionResult>[] ComputeContours(
      IReadOnlyList<Plane> planes,
      List<RhinoMesh> meshes, List<SourceInfo> meshSrc,
      List<Brep> breps, List<SourceInfo> brepSrc,
      List<Curve> inputCurves, List<SourceInfo> curveSrc,
      List<PointCloud> clouds, List<SourceInfo> cloudSrc,
      double tol, CancellationToken token)
    {
      // Holds one list per plane, in plane order. Each Parallel.For iteration writes only its own
      // slot, so no locking is needed. Within a plane, sections are ordered meshes, breps, curves,
      // then clouds, each in input order.
      var outSections = new List<SectionResult>[planes.Count];

      // one intersection cache per mesh
      var caches = new MeshIntersectionCache[meshes.Count];
      for (int i = 0; i < caches.Length; i++)
        caches[i] = new MeshIntersectionCache();

      try
      {
        // warm the caches on the building thread so parallel reuse is safe
        for (int i = 0; i < meshes.Count; i++)
        {
          token.ThrowIfCancellationRequested();
          // planes[0] exists because both callers return before computing when the plane list is
          // empty.
          Intersection.MeshPlane(meshes[i], caches[i], planes[0], tol, true);
        }

        var po = new ParallelOptions();
        po.CancellationToken = token;
        // Leaves two processors free but always uses at least one worker: 8 processors give 6, and
        // 2 or fewer give 1.
        po.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2);

        Parallel.For(0, planes.Count, po, pi =>
        {
          token.ThrowIfCancellationRequested();
          var plane = planes[pi];
          var localSections = new List<SectionResult>();

          // -------- meshes --------
          for (int i = 0; i < meshes.Count; i++)
          {
            token.ThrowIfCancellationRequested();
            var polylines = new List<Curve>();
            // Polylines with fewer than two points cannot form a curve and are dropped. The rest
            // become polyline curves, which Merge joins so a section through a closed mesh can
            // come out as one closed curve.
            var pls = Intersection.MeshPlane(meshes[i], caches[i], plane, tol, true);
            if (pls != null)
            {
              foreach (var pl in pls)
                if (pl != null && pl.Count > 1)
                  polylines.Add(pl.ToPolylineCurve());
            }
            var merged = Merge(polylines, tol);
            AddSection(localSections, merged, null, meshSrc[i]);
          }

          // -------- breps / surfaces / extrusions --------
          for (int i = 0; i < breps.Count; i++)
          {
            token.ThrowIfCancellationRequested();
            var crvs = new List<Curve>();
            Curve[] arr;
            Point3d[] pts;
            // The point output of BrepPlane is ignored; only the curves are kept, with null
            // entries filtered out.
            if (Intersection.BrepPlane(breps[i], plane, tol, out arr, out pts))
            {
              if (arr != null)
                crvs.AddRange(arr.Where(c => c != null));
            }
            var merged = Merge(crvs, tol);
            AddSection(localSections, merged, null, brepSrc[i]);
          }

          // -------- input curves --------
          for (int i = 0; i < inputCurves.Count; i++)
          {
            token.ThrowIfCancellationRequested();
            var crvs = new List<Curve>();
            var pts = new List<Point3d>();
            using (var events = Intersection.CurvePlane(inputCurves[i], plane, tol))
            {
              if (events != null)
              {
                foreach (var ev in events)
                {
                  // An overlap means the curve lies in the plane over a parameter interval, so
                  // that span is trimmed out as a curve. A crossing contributes only its point,
                  // which later becomes a point object.
                  if (ev.IsOverlap)
                  {
                    var sub = inputCurves[i].Trim(ev.OverlapA);
                    if (sub != null) crvs.Add(sub);
                  }
                  else
                  {
                    pts.Add(ev.PointA);
                  }
                }
              }
            }
            var merged = Merge(crvs, tol);
            AddSection(localSections, merged, pts, curveSrc[i]);
          }

          // -------- point clouds --------
          for (int i = 0; i < clouds.Count; i++)
          {
            token.ThrowIfCancellationRequested();
            var polylines = new List<Curve>();
            // A point cloud yields at most one polyline on each plane, and it is not passed
            // through Merge.
            var pl = PointCloudSection(clouds[i], plane, tol);
            if (pl != null && pl.Count > 1)
              polylines.Add(pl.ToPolylineCurve());
            AddSection(localSections, polylines, null, cloudSrc[i]);
          }

          outSections[pi] = localSections;
        });
      }
      finally
      {
        // Disposes the caches both on normal completion and when a cancellation exception leaves
        // the parallel loop.
        foreach (var c in caches)
          c?.Dispose();
      }

      return outSections;
    }

    // ------------------------------------------------------------------
    // shared helpers (compute + apply)
    // ------------------------------------------------------------------
    static List<Curve> Merge(List<Curve> objCurves, double tol)
    {
      // Returns the input list itself for zero or one curve, and also when JoinCurves yields
      // nothing, so callers may get back the list they passed in. Example: three mesh segments
      // whose ends meet within tol join into one closed curve.
      if (objCurves.Count <= 1)
        return objCurves;
      var joined = Curve.JoinCurves(objCurves, tol);
      return (joined != null && joined.Length > 0) ? joined.ToList() : objCurves;
    }

    /// <summary>
    /// Sources that produced nothing on this plane are dropped, so a SectionResult exists only for
    /// contributing sources. Curves and Points are never null afterwards, which BuildOutputItems
    /// relies on when it iterates them.
    /// </summary>
    static void AddSection(List<SectionResult> sections, List<Curve> curves, List<Point3d> points, SourceInfo src)
    {
      bool hasCurves = curves != null && curves.Count > 0;
      bool hasPoints = points != null && points.Count > 0;
      if (!hasCurves && !hasPoints)
        return;
      sections.Add(new SectionResult
      {
        Attr = src.Attr,
        IsSolid = src.IsSolid,
        SourceIndex = src.Index,
        Curves = hasCurves ? curves : new List<Curve>(),
        Points = hasPoints ? points : new List<Point3d>()
      });
    }

    /// <summary>
    /// With assignByInput and a source on a valid layer index, copies the source attributes, clears
    /// group membership so outputs do not join the source's groups, and fills in the layer's color,
    /// linetype and section style wherever those are layer-driven. Otherwise it builds fresh
    /// attributes on the current layer with that layer's color, linetype and section style. The
    /// result is shared by every item of one section.
    /// </summary>
    static ObjectAttributes BuildAttributes(RhinoDoc doc, bool assignByInput, ObjectAttributes srcAttr, int currentLayer)
    {
      if (assignByInput && srcAttr != null && srcAttr.LayerIndex >= 0)
      {
        var atts = srcAttr.Duplicate();
        atts.RemoveFromAllGroups();
        var layer = doc.Layers[atts.LayerIndex];
        if (layer != null)
        {
          if (atts.ColorSource == ObjectColorSource.ColorFromLayer)
            atts.ObjectColor = layer.Color;
          if (atts.LinetypeSource == ObjectLinetypeSource.LinetypeFromLayer)
            atts.LinetypeIndex = layer.LinetypeIndex;
          if (atts.SectionAttributesSource == ObjectSectionAttributesSource.FromLayer)
          {
            // When the layer has no custom section style, any custom style carried over on the
            // copied attributes is removed, so the output matches the layer.
            var ss = layer.GetCustomSectionStyle();
            if (ss == null)
              atts.RemoveCustomSectionStyle();
            else
              atts.SetCustomSectionStyle(ss);
          }
        }
        return atts;
      }

      var att = new ObjectAttributes { LayerIndex = currentLayer };
      var cur = doc.Layers[currentLayer];
      if (cur != null)
      {
        att.ObjectColor = cur.Color;
        att.LinetypeIndex = cur.LinetypeIndex;
        var ss = cur.GetCustomSectionStyle();
        if (ss != null)
          att.SetCustomSectionStyle(ss);
      }
      return att;
    }

    static ObjectAttributes MakeHatchAttributes(ObjectAttributes baseAttr, SectionStyle ss)
    {
      // A color counts as unset when it is empty or fully transparent; for example, a style color
      // with alpha 0 leaves the base attribute's color and color source untouched.
      bool Unset(Color c) => c.IsEmpty || c.A == 0;

      // Starts from the section attributes, clears the material and groups, and overrides each
      // color only where the style sets one. Unset boundary colors fall back to the parent.
      var att = baseAttr.Duplicate();
      att.MaterialIndex = -1;
      att.RemoveFromAllGroups();

      // hatch pattern color rides on the object color / plot color
      if (!Unset(ss.HatchPatternColor))
      {
        att.ColorSource = ObjectColorSource.ColorFromObject;
        att.ObjectColor = ss.HatchPatternColor;
      }
      if (!Unset(ss.HatchPatternPrintColor))
      {
        att.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
        att.PlotColor = ss.HatchPatternPrintColor;
      }
      if (!Unset(ss.BackgroundFillColor))
        att.HatchBackgroundFillColor = ss.BackgroundFillColor;
      if (!Unset(ss.BackgroundFillPrintColor))
        att.HatchBackgroundFillPrintColor = ss.BackgroundFillPrintColor;

      // Boundary visibility and plot weight are copied whether or not they are set.
      att.HatchBoundaryVisible = ss.BoundaryVisible;
      if (!Unset(ss.BoundaryColor))
      {
        att.HatchBoundaryColorSource = ItemColorSource.ColorFromObject;
        att.HatchBoundaryColor = ss.BoundaryColor;
      }
      else
      {
        att.HatchBoundaryColorSource = ItemColorSource.ColorFromParent;
      }
      if (!Unset(ss.BoundaryPrintColor))
      {
        att.HatchBoundaryPlotColorSource = ItemColorSource.ColorFromObject;
        att.HatchBoundaryPlotColor = ss.BoundaryPrintColor;
      }
      else
      {
        att.HatchBoundaryPlotColorSource = ItemColorSource.ColorFromParent;
      }
      att.HatchBoundaryPlotWeightMillimeters = ss.BoundaryPlotWeightMillimeters;

      // A boundary linetype on the style becomes a custom linetype with the source switched to the
      // object; without one, the base linetype stays.
      var lt = ss.GetBoundaryLinetype();
      if (lt != null)
      {
        att.SetCustomLinetype(lt);
        att.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
      }

      return att;
    }

    /// <summary>
    /// Duplicates first because one attribute instance is shared by all items of a section; writing
    /// the key into the shared copy would leave every item with the last key written.
    /// </summary>
    static ObjectAttributes WithKey(ObjectAttributes a, string key)
    {
      var b = a.Duplicate();
      b.SetUserString(KeyName, key);
      return b;
    }

    /// <summary>
    /// Recovers each plane's step by projecting its offset from basePt onto the unit normal and
    /// dividing by interval, with rounding absorbing floating error. Example: with interval 2, an
    /// origin 6.0000001 along the normal gives 3.00000005, which rounds to 3; an origin at -4 gives
    /// -2.
    /// </summary>
    static int[] ComputePlaneK(IReadOnlyList<Plane> planes, Point3d basePt, Vector3d normal, double interval)
    {
      var k = new int[planes.Count];
      for (int i = 0; i < planes.Count; i++)
        k[i] = (int)Math.Round((planes[i].Origin - basePt) * normal / interval);
      return k;
    }

    /// <summary>
    /// Used by both RunCommand and ReplayHistory, so both build the same lists in the same order.
    /// Instance references are exploded into parts with their transforms, and every part takes the
    /// instance's own attributes rather than the part attributes. Other objects are classified in
    /// place with the identity transform.
    /// </summary>
    static void GatherInputs(
      IEnumerable<RhinoObject> objects,
      List<RhinoMesh> meshes, List<SourceInfo> meshSrc,
      List<Brep> breps, List<SourceInfo> brepSrc,
      List<Curve> curves, List<SourceInfo> curveSrc,
      List<PointCloud> clouds, List<SourceInfo> cloudSrc)
    {
      var strayPoints = new List<Point3d>();
      // Holds the attributes of the first loose point met; the whole gathered cloud uses them.
      ObjectAttributes strayAttr = null;

      foreach (var ro in objects)
      {
        if (ro == null)
          continue;
        var srcAttr = ro.Attributes.Duplicate();

        if (ro is InstanceObject iref)
        {
          iref.Explode(true, Guid.Empty, true,
            out var parts, out var partAttrs, out var xforms);
          for (int i = 0; i < parts.Length; i++)
            Classify(parts[i]?.Geometry, xforms[i], srcAttr,
                     meshes, meshSrc, breps, brepSrc, curves, curveSrc,
                     clouds, cloudSrc, strayPoints, ref strayAttr);
        }
        else
        {
          Classify(ro.Geometry, Transform.Identity, srcAttr,
                   meshes, meshSrc, breps, brepSrc, curves, curveSrc,
                   clouds, cloudSrc, strayPoints, ref strayAttr);
        }
      }

      // loose points are gathered into a single contour cloud
      if (strayPoints.Count > 0)
      {
        clouds.Add(new PointCloud(strayPoints));
        cloudSrc.Add(new SourceInfo { Attr = strayAttr, IsSolid = false });
      }

      // each source gets a stable index, used in the output keys matched on replay
      int srcIdx = 0;
      foreach (var e in meshSrc) e.Index = srcIdx++;
      foreach (var e in brepSrc) e.Index = srcIdx++;
      foreach (var e in curveSrc) e.Index = srcIdx++;
      foreach (var e in cloudSrc) e.Index = srcIdx++;
    }

    /// <summary>
    /// Flattens the per-plane sections into OutItems plane by plane, which gives the contiguous
    /// runs that the grouping loop expects. Curves become Kind 0, points Kind 1, and hatches Kind 2
    /// when outputAll is set. Keys read source:step:kind:counter, with a separate counter per kind
    /// per section; for example, the second curve of source 2 on step -3 is "2:-3:0:1".
    /// </summary>
    static List<OutItem> BuildOutputItems(
      RhinoDoc doc,
      List<SectionResult>[] sectionsPerPlane, int[] planeK,
      bool assignByInput, bool outputAll, int currentLayer, double tol)
    {
      var items = new List<OutItem>();
      for (int p = 0; p < sectionsPerPlane.Length; p++)
      {
        var sections = sectionsPerPlane[p];
        if (sections == null)
          continue;
        int k = planeK[p];
        foreach (var s in sections)
        {
          int src = s.SourceIndex;
          // One attribute set is built per section and shared by its curves and points.
          var att = BuildAttributes(doc, assignByInput, s.Attr, currentLayer);
          int c = 0;
          foreach (var crv in s.Curves)
          {
            // Null curves are skipped without advancing the counter, so key counters stay dense.
            if (crv == null) continue;
            items.Add(new OutItem { Plane = p, K = k, Kind = 0, Key = src + ":" + k + ":0:" + c, Curve = crv, Attr = att });
            c++;
          }
          c = 0;
          foreach (var pt in s.Points)
          {
            items.Add(new OutItem { Plane = p, K = k, Kind = 1, Key = src + ":" + k + ":1:" + c, Point = pt, Attr = att });
            c++;
          }

          if (outputAll)
          {
            var ss = att.GetCustomSectionStyle();
            // Hatches need a section style with a hatch pattern, and either a fill rule of closed
            // curves or a solid source (a closed mesh or a solid brep).
            if (ss != null && ss.HatchIndex >= 0 &&
                (ss.SectionFillRule == ObjectSectionFillRule.ClosedCurves || s.IsSolid))
            {
              // a hatch fill is only meaningful on closed boundaries
              var closed = s.Curves.Where(crv => crv != null && crv.IsClosed).ToList();
              if (closed.Count > 0)
              {
                // Each hatch returned gets its own counter under Kind 2, and all of them share one
                // hatch attribute set built from the section attributes.
                var hatches = Hatch.Create(closed, ss.HatchIndex, ss.HatchRotationRadians, ss.HatchScale, tol);
                if (hatches != null)
                {
                  var hAtt = MakeHatchAttributes(att, ss);
                  c = 0;
                  foreach (var h in hatches)
                  {
                    items.Add(new OutItem { Plane = p, K = k, Kind = 2, Key = src + ":" + k + ":2:" + c, Hatch = h, Attr = hAtt });
                    c++;
                  }
                }
              }
            }
          }
        }
      }
      return items;
    }

    /// <summary>
    /// Tags the attributes with the item's key and passes the history record, so each output is
    /// linked to the record when one exists. An unknown Kind adds nothing and returns Guid.Empty,
    /// which the caller treats as a failed add.
    /// </summary>
    static Guid AddOutItem(RhinoDoc doc, OutItem it, HistoryRecord history)
    {
      var att = WithKey(it.Attr, it.Key);
      switch (it.Kind)
      {
        case 0: return doc.Objects.AddCurve(it.Curve, att, history, false);
        case 1: return doc.Objects.AddPoint(it.Point, att, history, false);
        case 2: return doc.Objects.AddHatch(it.Hatch, att, history, false);
      }
      return Guid.Empty;
    }

    /// <summary>
    /// Replay counterpart of AddOutItem, with the same Kind dispatch and key tagging, but it writes
    /// into a replay result instead of adding to the document.
    /// </summary>
    static void UpdateOutItem(ReplayHistoryResult r, OutItem it)
    {
      var att = WithKey(it.Attr, it.Key);
      switch (it.Kind)
      {
        case 0: r.UpdateToCurve(it.Curve, att); break;
        case 1: r.UpdateToPoint(it.Point, att); break;
        case 2: r.UpdateToHatch(it.Hatch, att); break;
      }
    }

    // --------------------------------------------------------------------
    // history recording
    // --------------------------------------------------------------------
    static void WriteContourHistory(HistoryRecord h, ObjRef[] sources,
      Point3d basePt, Point3d endPt, double interval,
      bool assignByInput, bool outputAll, bool groupByPlane, bool limitRange)
    {
      // Slot layout: 0 base point, 1 end point, 2 interval, 3 to 6 the four toggles, 7 the source
      // count, and the sources from slot 100 on. ReadContourHistory reads the same slots, so
      // changing this layout calls for a different HistoryVersion.
      h.SetPoint3d(0, basePt);
      h.SetPoint3d(1, endPt);
      h.SetDouble(2, interval);
      h.SetBool(3, assignByInput);
      h.SetBool(4, outputAll);
      h.SetBool(5, groupByPlane);
      h.SetBool(6, limitRange);
      h.SetInt(7, sources.Length);
      for (int i = 0; i < sources.Length; i++)
        h.SetObjRef(100 + i, sources[i]);
    }

    static bool ReadContourHistory(ReplayHistoryData r,
      out List<ObjRef> sources, out Point3d basePt, out Point3d endPt,
      out double interval, out bool assignByInput, out bool outputAll,
      out bool groupByPlane, out bool limitRange)
    {
      // The out values are preset so every early false return leaves them defined.
      sources = new List<ObjRef>();
      basePt = endPt = Point3d.Origin;
      interval = 0;
      assignByInput = outputAll = groupByPlane = limitRange = false;

      // Fails as soon as any slot cannot be read.
      if (!r.TryGetPoint3d(0, out basePt)) return false;
      if (!r.TryGetPoint3d(1, out endPt)) return false;
      if (!r.TryGetDouble(2, out interval)) return false;
      if (!r.TryGetBool(3, out assignByInput)) return false;
      if (!r.TryGetBool(4, out outputAll)) return false;
      if (!r.TryGetBool(5, out groupByPlane)) return false;
      if (!r.TryGetBool(6, out limitRange)) return false;

      int n;
      if (!r.TryGetInt(7, out n)) return false;
      // Null references are skipped, so fewer sources than recorded may come back; the read fails
      // only when none remain.
      for (int i = 0; i < n; i++)
      {
        var src = r.GetRhinoObjRef(100 + i);
        if (src != null) sources.Add(src);
      }
      return sources.Count > 0;
    }

    // --------------------------------------------------------------------
    // ReplayHistory: rebuilds the contours from the recorded inputs.
    //
    // Output objects are matched to their recorded key by the KeyName
    // UserString baked onto every object at record time, so a replay updates
    // the objects the previous run produced (stable GUIDs) and only appends
    // results for keys that are new.
    // --------------------------------------------------------------------
    protected override bool ReplayHistory(ReplayHistoryData replayData)
    {
      if (replayData.HistoryVersion != HistoryVersion)
        return false; // recorded with another layout

      var doc = replayData.Document;
      if (doc == null)
        return false;

      if (!ReadContourHistory(replayData, out var sources,
            out var basePt, out var endPt, out var interval,
            out bool assignByInput, out bool outputAll, out bool groupByPlane,
            out bool limitRange))
        return false;

      // The recorded values are checked the same way RunCommand checks them: a non-positive
      // interval or coincident points end the replay.
      if (interval <= 0)
        return false;

      var normal = endPt - basePt;
      if (!normal.Unitize())
        return false;

      // regather the source geometry from the previous objects, exactly as
      // the command did
      var meshes = new List<RhinoMesh>();
      var meshSrc = new List<SourceInfo>();
      var breps = new List<Brep>();
      var brepSrc = new List<SourceInfo>();
      var curves = new List<Curve>();
      var curveSrc = new List<SourceInfo>();
      var clouds = new List<PointCloud>();
      var cloudSrc = new List<SourceInfo>();
      GatherInputs(sources.Select(r => r?.Object()),
                   meshes, meshSrc, breps, brepSrc, curves, curveSrc, clouds, cloudSrc);
      if (meshes.Count == 0 && breps.Count == 0 && curves.Count == 0 && clouds.Count == 0)
        return false;

      var bbox = BoundingBox.Empty;
      foreach (var m in meshes) bbox.Union(m.GetBoundingBox(true));
      foreach (var b in breps) bbox.Union(b.GetBoundingBox(true));
      foreach (var c in curves) bbox.Union(c.GetBoundingBox(true));
      foreach (var cd in clouds) bbox.Union(cd.GetBoundingBox(true));
      // In Range mode an invalid box does not stop the replay, because the planes come from the
      // base and end points alone.
      if (!limitRange && !bbox.IsValid)
        return false;

      var planes = BuildContourPlanes(bbox, basePt, normal, interval, limitRange, endPt);
      if (planes.Count == 0)
        return false;

      double tol = doc.ModelAbsoluteTolerance;
      // Runs synchronously with CancellationToken.None, so Esc cannot interrupt a replay.
      var sections = ComputeContours(planes, meshes, meshSrc, breps, brepSrc,
                                     curves, curveSrc, clouds, cloudSrc, tol,
                                     CancellationToken.None);
      // Uses the layer that is current at replay time, so ByCurrentLayer outputs follow whichever
      // layer is current then.
      int currentLayer = doc.Layers.CurrentLayerIndex;
      var planeK = ComputePlaneK(planes, basePt, normal, interval);
      var items = BuildOutputItems(doc, sections, planeK,
                                   assignByInput, outputAll, currentLayer, tol);
      if (items.Count == 0)
        return false;

      // existing output objects, by their recorded key
      var results = replayData.Results;
      // Maps each key to the first result carrying it; results without a key are never matched.
      var existing = new Dictionary<string, int>();
      for (int i = 0; i < results.Length; i++)
      {
        var ro = results[i].ExistingObject;
        var k = ro?.Attributes?.GetUserString(KeyName);
        if (!string.IsNullOrEmpty(k) && !existing.ContainsKey(k))
          existing[k] = i;
      }

      // Each item claims its matching result and removes the key so that result is not updated
      // twice, while unmatched items get a newly appended result. Example: if the earlier outputs
      // carry keys "0:0:0:0" and "0:1:0:0" and the source now also crosses step 2, both are
      // updated in place and "0:2:0:0" is appended. Results whose keys are no longer produced are
      // left alone by this loop.
      foreach (var it in items)
      {
        ReplayHistoryResult r;
        if (it.Key != null && existing.TryGetValue(it.Key, out int existIdx))
        {
          r = results[existIdx];
          existing.Remove(it.Key);
        }
        else
        {
          r = replayData.AppendHistoryResult();
        }
        if (r != null)
          UpdateOutItem(r, it);
      }

      return true;
    }

    /// <summary>
    /// Classify one geometry item (duplicated, then transformed by xform):
    ///   mesh          -> MeshPlane
    ///   brep / surface / face / subd / extrusion -> BrepPlane (+ hatch: solid)
    ///   curve         -> CurvePlane
    ///   point cloud   -> point-cloud section
    ///   loose point   -> gathered into one point cloud
    /// </summary>
    static void Classify(GeometryBase g, Transform xform, ObjectAttributes srcAttr,
                         List<RhinoMesh> meshes, List<SourceInfo> meshSrc,
                         List<Brep> breps, List<SourceInfo> brepSrc,
                         List<Curve> curves, List<SourceInfo> curveSrc,
                         List<PointCloud> clouds, List<SourceInfo> cloudSrc,
                         List<Point3d> strayPoints, ref ObjectAttributes strayAttr)
    {
      if (g == null)
        return;
      g = g.Duplicate(); // never modify the document's geometry
      if (g == null)
        return;
      // The identity transform for plain objects, or the part's transform for exploded instances,
      // puts the geometry where it appears in the model.
      g.Transform(xform);

      // Extrusion and BrepFace derive from Surface, so their cases must come before the Surface
      // case to be reached. A conversion that yields null adds no SourceInfo either, which keeps
      // each geometry list aligned index for index with its source list.
      switch (g)
      {
        case RhinoMesh m:
          meshes.Add(m);
          // A closed mesh counts as solid, which lets hatches be created under any fill rule.
          meshSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = m.IsClosed });
          break;

        case Extrusion e:
          {
            var b = e.ToBrep();
            if (b != null)
            {
              breps.Add(b);
              brepSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = b.IsSolid });
            }
            break;
          }

        case SubD sd:
          {
            var b = sd.ToBrep();
            if (b != null)
            {
              breps.Add(b);
              brepSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = b.IsSolid });
            }
            break;
          }

        case Brep b:
          breps.Add(b);
          brepSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = b.IsSolid });
          break;

        case BrepFace f:
          {
            var b = f.DuplicateFace(false);
            if (b != null)
            {
              breps.Add(b);
              brepSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = b.IsSolid });
            }
            break;
          }

        case Surface s:
          {
            var b = s.ToBrep();
            if (b != null)
            {
              breps.Add(b);
              brepSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = b.IsSolid });
            }
            break;
          }

        case Curve c:
          curves.Add(c);
          curveSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = false });
          break;

        case PointCloud pc:
          clouds.Add(pc);
          cloudSrc.Add(new SourceInfo { Attr = srcAttr, IsSolid = false });
          break;

        case Rhino.Geometry.Point pt:
          strayPoints.Add(pt.Location);
          // Only the first loose point's attributes are kept.
          strayAttr ??= srcAttr;
          break;
      }
    }

    /// <summary>
    /// Planar section of a point cloud: project points within tolerance of
    /// the plane and order them with a nearest-neighbour tour.
    /// </summary>
    static Polyline PointCloudSection(PointCloud cloud, Plane plane, double tol)
    {
      // Points within tol of the plane are projected onto it and kept; for example, with tol 0.01,
      // a point 0.005 off the plane is kept and one 0.02 off is dropped.
      var projected = new List<Point3d>();
      for (int i = 0; i < cloud.Count; i++)
      {
        var p = cloud[i].Location;
        var pp = plane.ClosestPoint(p);
        if (pp.DistanceTo(p) <= tol)
          projected.Add(pp);
      }
      if (projected.Count < 2)
        return null;

      // Builds a greedy tour from the first kept point, each step taking the closest remaining
      // point, with ties going to the lower index. Example: kept x positions 0, 5 and 1 give the
      // order 0, 1, 5. The work grows with the square of the point count, and the polyline is left
      // open.
      var remaining = new List<Point3d>(projected);
      var ordered = new List<Point3d>();
      var current = remaining[0];
      remaining.RemoveAt(0);
      ordered.Add(current);
      while (remaining.Count > 0)
      {
        int best = 0;
        double bestDist = double.MaxValue;
        for (int i = 0; i < remaining.Count; i++)
        {
          double d = current.DistanceTo(remaining[i]);
          if (d < bestDist)
          {
            bestDist = d;
            best = i;
          }
        }
        current = remaining[best];
        remaining.RemoveAt(best);
        ordered.Add(current);
      }
      return new Polyline(ordered);
    }

    static List<Plane> BuildContourPlanes(BoundingBox bbox, Point3d basePt, Vector3d normal, double interval, bool limitRange, Point3d endPt)
    {
      // Every plane shares the unit normal, with origins at basePt plus normal times interval
      // times k.
      var planes = new List<Plane>();
      if (limitRange)
      {
        // Example: a base and end 5 apart with interval 2 give k0 = 2, so three planes at 0, 2 and
        // 4; the end point itself gets a plane only when the length is an exact multiple.
        double length = basePt.DistanceTo(endPt);
        int k0 = (int)Math.Floor(length / interval);
        for (int k = 0; k <= k0; k++)
          planes.Add(new Plane(basePt + normal * (interval * k), normal));
        return planes;
      }

      // bounding-box projection extrema onto the normal (corners suffice;
      // this also covers non-axis-aligned normals)
      double minDist = double.MaxValue;
      double maxDist = double.MinValue;
      foreach (var corner in bbox.GetCorners())
      {
        double d = (corner - basePt) * normal;
        if (d < minDist) minDist = d;
        if (d > maxDist) maxDist = d;
      }
      // maxDist stays below minDist only if no corner updated the extremes.
      if (maxDist < minDist)
        return planes;

      // Floor and ceiling round outward so the outermost planes lie on or beyond the box. Example:
      // projections from -2.3 to 7.1 with interval 2 give k from -2 to 4, so seven planes at -4,
      // -2, 0, 2, 4, 6 and 8.
      int k1 = (int)Math.Floor(minDist / interval);
      int k2 = (int)Math.Ceiling(maxDist / interval);
      for (int k = k1; k <= k2; k++)
        planes.Add(new Plane(basePt + normal * (interval * k), normal));
      return planes;
    }

    /// <summary>Input-lineage metadata attached to a section result.</summary>
    sealed class SourceInfo
    {
      /// <summary>
      /// Attr is the attribute copy taken in GatherInputs and shared by every part of an exploded
      /// instance.
      /// </summary>
      public ObjectAttributes Attr;
      public bool IsSolid;
      /// <summary>
      /// Set by GatherInputs only after all sources are collected; it stays 0 until then.
      /// </summary>
      public int Index;
    }

    /// <summary>
    /// Pure output of the compute phase for one source on one plane. No UI /
    /// RhinoObject / document access — built by the compute thread, applied
    /// on the UI thread.
    /// </summary>
    sealed class SectionResult
    {
      public ObjectAttributes Attr;
      public bool IsSolid;
      public int SourceIndex;
      /// <summary>
      /// Never null once built by AddSection; at least one of the two lists is non-empty.
      /// </summary>
      public List<Curve> Curves;
      public List<Point3d> Points;
    }

    // One contour output object staged for the apply pass: the geometry
    // itself plus its source-lineage attributes (hatches already carry their
    // final hatch attributes). Applied either by Add* (first run) or by
    // ReplayHistoryResult Update* (recorded replay), tagged with Key so a
    // replay reuses the object the previous run produced for that key.
    struct OutItem
    {
      public int Plane;   // index into the plane list (group bucketing)
      public int K;       // plane-grid index: K * interval along normal
      public int Kind;    // 0 curve, 1 point, 2 hatch
      public string Key;  // output key matched by ReplayHistory
      /// <summary>
      /// Only the field matching Kind is read by AddOutItem and UpdateOutItem; the other geometry
      /// fields stay at their defaults.
      /// </summary>
      public Curve Curve;
      public Point3d Point;
      public Hatch Hatch;
      public ObjectAttributes Attr;
    }
  }
}
