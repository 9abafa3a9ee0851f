/*
 * Turns a selection of Rhino objects into a flat 2D hidden-line drawing that is added back to the
 * document. The constructor sorts the selection into geometry for the hidden line computation,
 * annotations and text dots. Block instances are exploded into pieces first, and each piece
 * records which clipping planes it participates in. ComputeHld runs the hidden line computation
 * for one viewport on a background task, using the clipping planes active in a chosen view, and
 * keeps the result. Draw2D then builds a transform from hidden-line space to the output plane and
 * calls Activate, which adds curves, section hatches, points, the view rectangle, annotations and
 * dots, and can group them by source; ComputeHld must succeed before Make2DBoundingBox or Draw2D
 * are used.
 */
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI.Internal.TabPanels;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

namespace Commands.Commands.Make2DCommand
{
  class Make2DHelper
  {
    /// <summary>
    /// Assembly passed to the localization lookup for the exception message in Draw2D, so that
    /// string is resolved against this assembly.
    /// </summary>
    static readonly Assembly g_assembly = typeof(Make2DHelper).Assembly;
    /// <summary>
    /// Geometry pieces fed to the hidden line computation, each with its world transform, layer and
    /// clipping plane participation; filled once by the constructor and read by every ComputeHld.
    /// </summary>
    readonly List<HldObject> m_hld_objects = new List<HldObject>();
    /// <summary>
    /// Annotations never enter the hidden line computation; Activate copies them into the output
    /// directly after a clipping test.
    /// </summary>
    readonly List<HldAnnotation> m_annotation_objects = new List<HldAnnotation>();
    /// <summary>
    /// Text dots also bypass the hidden line computation; they are output, and counted in the
    /// bounding box, only for parallel projections.
    /// </summary>
    readonly List<HldDot> m_dot_objects = new List<HldDot>();
    /// <summary>
    /// Every clipping plane object handed to the constructor; may be null, in which case no
    /// participation lists and no view clipping planes are built.
    /// </summary>
    readonly ClippingPlaneObject[] m_cp_objects;
    readonly double m_tolerance;
    /// <summary>
    /// Replaced by UpdateProperties together with m_layer_table, which is built from these
    /// properties.
    /// </summary>
    Make2DProperties m_properties;
    readonly Rhino.RhinoDoc m_doc;
    /// <summary>
    /// Result of the last ComputeHld; disposed and replaced on each new computation, and null until
    /// one has produced a result.
    /// </summary>
    HiddenLineDrawing m_hidden_line_drawing;
    /// <summary>
    /// Cached output bounding box in hidden-line space; an invalid box means Make2DBoundingBox
    /// still has to compute it.
    /// </summary>
    BoundingBox m_bbox = BoundingBox.Empty;
    Make2DLayerTable m_layer_table;
    /// <summary>
    /// Border of the view; Activate transforms this same instance in place into page coordinates
    /// before using it.
    /// </summary>
    Polyline m_view_rectangle;
    bool m_is_parallel_view;
    string m_description;
    bool m_occlusion;
    /// <summary>
    /// Set by SetWorldAnnotationBoundingBox; while true the bounding box takes annotations from
    /// m_world_ann_box instead of from the individual annotations.
    /// </summary>
    bool m_use_world_ann_box;
    BoundingBox m_world_ann_box = BoundingBox.Empty;
    ClippingPlaneObject[] m_active_cps;
    /// <summary>
    /// Kept index-aligned with the clipping planes added to the hidden line parameters: entry i is
    /// the object that produced plane i, so a curve's ClippingPlaneIndex maps back to its clipping
    /// plane object. A plane with depth adds two entries for the same object.
    /// </summary>
    List<ClippingPlaneObject> m_hld_cp_objects = new List<ClippingPlaneObject>();

    /// <summary>
    /// Check object clipping plane participating
    /// </summary>
    /// <param name="parentObj">parent Object</param>
    /// <param name="obj">current object</param>
    /// <param name="planes">clipping plane objects to check</param>
    /// <param name="participating">clipping planes the object participates in</param>
    /// <returns>true if the clipping planes were evaluated</returns>
    public bool CalculateObjectParticipation(RhinoObject parentObj, RhinoObject obj, ClippingPlaneObject[] planes, out List<ClippingPlaneObject> participating )
    {
      // Assigned before any check so callers always get an empty list rather than null, even on
      // the early false return.
      participating = new List<ClippingPlaneObject>();

      // With no planes (for example when the command had no clipping plane objects) the object
      // participates in none of them and false is returned.
      if (obj == null || planes == null || planes.Length == 0)
        return false;

      foreach (var plane in planes)
      {
        var geom = plane.ClippingPlaneGeometry;
        // A plane without participation lists cuts every object, so it is added without looking at
        // ids or layers.
        if (geom.ParticipationListsEnabled == false)
        {
          participating.Add(plane);
          continue;
        }
        geom.GetClipParticipation(out var objectIds, out var layerIndices, out var exclude);
        var objIds = objectIds.ToList();
        var layerIndexs = layerIndices.ToList();
        // The object counts as listed when its own id or its parent's id is in the id list, or
        // when its layer or its parent's layer, or any ancestor layer of either, is in the layer
        // list; a null parent adds nothing. Example: object id not listed, but its layer's parent
        // layer is listed, so inside is true.
        bool inside = !(!objIds.Contains(obj.Id) && (parentObj is null || !objIds.Contains(parentObj.Id))
          && (!LayerParticipates(layerIndexs, obj.Attributes.LayerIndex) &&
              (parentObj is null || !LayerParticipates(layerIndexs, parentObj.Attributes.LayerIndex))));
        // With exclude set, the lists name objects the plane does not cut, so membership is
        // inverted: listed with exclude is skipped, unlisted with exclude is added, and without
        // exclude only listed objects are added.
        if (exclude ? !inside : inside)
        {
          participating.Add(plane);
        }
      }
      // True only says the planes were evaluated; the participating list can still be empty.
      return true;
    }
    /// <summary>
    /// Turns an object's participating clipping plane objects into the planes used for clipping,
    /// keeping only those also active in the current view. A null participation list gives an empty
    /// list, so the object is clipped by nothing.
    /// </summary>
    static List<Plane> ViewClipPlanes(List<ClippingPlaneObject> participating, List<ClippingPlaneObject> viewClippingPlanes)
    {
      var clipPlanes = new List<Plane>();

      if (participating != null)
      {
        foreach (var pln in participating)
        {
          // Each kept object can add one plane, or two when its depth is enabled, through
          // AddObjectClipPlanes.
          if (viewClippingPlanes.Contains(pln))
            AddObjectClipPlanes(pln, clipPlanes);
        }
      }
        return clipPlanes;
    }

    /// <summary>
    /// Walk the top-level InstanceObject's definition tree to find the
    /// InstanceObject that immediately owns <paramref name="pieceId"/>.
    /// <paramref name="pieceXform"/> is the piece's accumulated transform
    /// and is used to disambiguate duplicate IDs in linked-block scenarios.
    /// Returns <paramref name="top"/> itself if the piece is at the root
    /// level (not inside any nested InstanceObject).
    /// </summary>
    static InstanceObject FindImmediateParent(InstanceObject top, Guid pieceId, Transform pieceXform)
    {
      // best starts null with an infinite deviation, so the first match always wins; if the id is
      // found nowhere the result is null, and the constructor falls back to the top instance.
      InstanceObject best = null;
      double best_deviation = double.MaxValue;
      if (top != null)
        FindImmediateParentRecursive(top, top.InstanceXform, pieceId, pieceXform, ref best, ref best_deviation);
      return best;
    }

    /// <summary>
    /// Recursive helper for <see cref="FindImmediateParent"/>.
    /// Among all InstanceObjects whose definitions directly contain the
    /// target ID, selects the one whose accumulated transform most closely
    /// matches <paramref name="pieceXform"/> (smallest max-element difference).
    /// </summary>
    static void FindImmediateParentRecursive(InstanceObject current, Transform accumulated, Guid pieceId,
      Transform pieceXform, ref InstanceObject best, ref double best_deviation)
    {
      // An instance without a definition ends this branch of the search.
      var def = current?.InstanceDefinition;
      if (def == null)
        return;

      var objects = def.GetObjects();
      foreach (var obj in objects)
      {
        if (obj == null)
          continue;

        // The same id can appear in several definitions in linked or repeated blocks, so every
        // match is scored and only the closest transform is kept.
        if (obj.Id == pieceId)
        {
          // Measure how closely this instance's transform matches the piece's
          double deviation = 0;
          // Deviation is the largest absolute difference over all 16 matrix entries. Example:
          // identical matrices except translation x of 10 against 10.0001 give a deviation of
          // 0.0001.
          for (int r = 0; r < 4; r++)
            for (int c = 0; c < 4; c++)
              deviation = Math.Max(deviation, Math.Abs(accumulated[r, c] - pieceXform[r, c]));

          // Strict less-than keeps the earlier candidate when two deviations tie.
          if (deviation < best_deviation)
          {
            best_deviation = deviation;
            best = current;
          }
        }

        // Nested instances are searched with their transform composed onto the accumulated one, so
        // deeper matches are compared in the same frame as pieceXform.
        if (obj is InstanceObject nested)
          FindImmediateParentRecursive(nested, accumulated * nested.InstanceXform, pieceId, pieceXform,
            ref best, ref best_deviation);
      }
    }

    /// <summary>
    /// Appends the clipping plane with its normal reversed, and for a plane with depth enabled a
    /// second plane that bounds the kept region at that depth.
    /// </summary>
    static void AddObjectClipPlanes(ClippingPlaneObject plane, List<Plane> obj_clippingplanes)
    {
      Plane pln = plane.ClippingPlaneGeometry.Plane;
      pln.Flip();
      obj_clippingplanes.Add(pln);

      // Note, using the Plane Intersections display mode, it's possible to have multiple objects
      // cutting the same object.  This is OK--just ignore the possible duplicate planes
      if (plane.ClippingPlaneGeometry.PlaneDepthEnabled)
      {
        // Hidden line clipping test uses two back to back planes to clip at a certain distance
        // "behind" the (flipped) frustum plane. So, add a plane to implement that behavior.
        Plane depth_plane = new Plane(pln);
        // Example: flipped plane at the origin with normal (0,0,-1) and depth 5: the copy moves by
        // -5 times (0,0,-1) to z = 5 and is flipped back to normal (0,0,1), giving two planes with
        // opposite normals 5 units apart.
        depth_plane.Translate(-plane.ClippingPlaneGeometry.PlaneDepth * pln.Normal);
        depth_plane.Flip();
        obj_clippingplanes.Add(depth_plane);
      }
    }

    /// <summary>
    /// Check whether a layer or one of its parent layers is in the given layer list
    /// </summary>
    bool LayerParticipates(List<int> layerIndices, int layerIndex)
    {
      // An empty layer list means no layer-based participation at all.
      if (layerIndices.Count == 0)
        return false;

      // An index outside the layer table gives a null layer, so the loop is skipped and false is
      // returned.
      var layer = layerIndex >= 0 && layerIndex < m_doc.Layers.Count ? m_doc.Layers[layerIndex] : null;
      // Walks from the layer up through its parents; the first listed layer on the way makes it
      // participate. Example: list {4}, object on layer 9 whose parent is layer 4, so the result
      // is true.
      while (null != layer)
      {
        if (layerIndices.Contains(layer.Index))
          return true;
        // A top-level layer has an empty parent id, which ends the walk.
        if (layer.ParentLayerId == Guid.Empty)
          break;
        layer = m_doc.Layers.FindId(layer.ParentLayerId);
      }
      return false;
    }

    /// <summary>
    /// Sorts each visible selected object into annotations, dots or hidden-line geometry, checking
    /// in that order: annotation, dot, block instance, SubD, anything else. Block instances are
    /// exploded and their pieces sorted the same way; only geometry reaches the hidden line
    /// computation.
    /// </summary>
    public Make2DHelper(Rhino.RhinoDoc doc, ObjRef[] objRefs, ClippingPlaneObject[] cpObs, Make2DProperties inProperties,
      Polyline viewRectangle, bool isParallelView, bool occlusion, Guid viewportId)
    {
      m_doc = doc;
      m_properties = inProperties;
      m_layer_table = new Make2DLayerTable(doc, m_properties);
      m_cp_objects = cpObs;
      // The document's absolute tolerance is used both by the hidden line computation and by the
      // annotation clipping test.
      m_tolerance = doc.ModelAbsoluteTolerance;
      m_view_rectangle = viewRectangle;
      m_is_parallel_view = isParallelView;
      m_occlusion = occlusion;

      foreach (var obj_ref in objRefs)
      {
        if (obj_ref == null)
          continue; // should never happen, but I don't know of an easy way to prove that

        var rhino_object = obj_ref.Object();
        // Hidden objects produce no output.
        if (rhino_object==null || !rhino_object.Visible)
          continue;

        // At most one of these three casts succeeds, since they target different object classes.
        AnnotationObjectBase annobj = rhino_object as AnnotationObjectBase;
        InstanceObject parent_iobj = rhino_object as InstanceObject;
        var dotObject = rhino_object as TextDotObject;

        if (annobj!=null)
        {
          var acbase = annobj.Geometry as AnnotationBase;
          if (acbase == null)
            continue;
          
          // The layer index is stored as uint; the annotation plane normal is kept for the
          // flat-to-view test in GetWorldAnnotationBox.
          var stampAnnote = new HldAnnotation(annobj, (uint)rhino_object.Attributes.LayerIndex, acbase.Plane.Normal);
          if (m_cp_objects != null)
          {
            // parent_iobj is null on this path, so only the annotation's own id and layer decide
            // participation.
            CalculateObjectParticipation(parent_iobj, rhino_object, m_cp_objects, out var participating);
            stampAnnote.ClippingPlaneObjects = participating;
          }

          m_annotation_objects.Add(stampAnnote);          
          continue;
        }

        // Dot objects — add HldDot directly without HLR
        if (dotObject != null)
        {
          var tDot = dotObject.Geometry as TextDot;
          if (tDot == null)
            continue;
          var dot_hld = new HldDot(dotObject, (uint)rhino_object.Attributes.LayerIndex);
          m_dot_objects.Add(dot_hld);
          continue;
        }

        if (parent_iobj != null)
        {
          // Explode in viewport context with world geometry: nested block
          // transforms apply and xforms encode world positions.
          parent_iobj.Explode(true, viewportId, true, out RhinoObject[] exploded, out ObjectAttributes[] exp_attr,
            out Transform[] exp_xform);
          // The loop indexes all three arrays with the same i, so a length mismatch skips this
          // whole instance.
          if (exploded.Length != exp_attr.Length || exploded.Length != exp_xform.Length)
          {
            // debug assert, should never happen
            continue;
          }
          for (int i = 0; i < exploded.Length; i++)
          {
            // Hidden and locked pieces, and clipping planes inside the block, produce no output.
            if (exploded[i].Visible == false)
              continue;
            if (exploded[i].IsLocked)
              continue;
            if (exploded[i].ObjectType == ObjectType.ClipPlane)
              continue;

            // Store the source block name and instance on each piece geometry so
            // the output curves can be grouped by instance.
            var geom = exploded[i].Geometry;
            // Geometry that already carries block data keeps it; otherwise it is tagged with this
            // top-level instance's definition name and id, which Activate reads back to group
            // output curves by instance.
            var blockData = geom.UserData.Find(typeof(Make2DBlockData)) as Make2DBlockData;
            if (blockData == null)
            {
              string name = parent_iobj.InstanceDefinition.Name;
              Guid instanceGuid = parent_iobj.Id;
              // A null definition name leaves the piece untagged.
              if (null != name)
              {
                blockData = new Make2DBlockData(name, instanceGuid);
                geom.UserData.Add(blockData);
              }
            }
            
            // Attach immediate parent for annotations inside the current parent instance
            var ann = exploded[i] as AnnotationObjectBase;
            var dot = exploded[i] as TextDotObject;
            if (ann != null || dot != null)
            {
              if (ann != null)
              {
                var acbase = ann.Geometry as AnnotationBase;
                if (acbase == null)
                  continue;
                // FindImmediateParent finds the nested instance that owns the annotation, using
                // the piece transform to tell duplicate ids apart; both it and the top instance
                // are stored so text fields can be evaluated in Activate.
                var immediateParent = FindImmediateParent(parent_iobj, exploded[i].Id, exp_xform[i]) ?? parent_iobj;
                var exploded_annot = new HldAnnotation(ann, (uint)exp_attr[i].LayerIndex, acbase.Plane.Normal, exp_xform[i], parent_iobj, immediateParent);
                if (m_cp_objects != null)
                {
                  CalculateObjectParticipation(parent_iobj, exploded[i], m_cp_objects, out var participating);
                  exploded_annot.ClippingPlaneObjects = participating;
                }
                m_annotation_objects.Add(exploded_annot);
              }
              else if (dot != null)
              {
                var tDot = dot.Geometry as TextDot;
                if (tDot != null)
                {
                  // Exploded dots keep their world transform from the explode, unlike top-level
                  // dots, which are built without one.
                  var exploded_dot = new HldDot(dot, (uint)exp_attr[i].LayerIndex, exp_xform[i]);
                  m_dot_objects.Add(exploded_dot);
                }
              }
              continue;
            }

            // Without clipping plane objects, geometry pieces of blocks get an empty participation
            // list, like top-level objects.

            // SubD pieces are converted to Brep form for the hidden line computation.
            if (exploded[i].ObjectType == Rhino.DocObjects.ObjectType.SubD)
            {
              if (exploded[i].Geometry.HasBrepForm)
              {
                if (exploded[i].Geometry is SubD subd)
                {
                  // Pieces whose Brep conversion returns null are dropped.
                  Brep brep = subd.ToBrep(SubDToBrepOptions.DefaultUnpacked);
                  if (brep != null)
                  {
                    // For block pieces the parent instance's id and layer also count when matching
                    // participation lists.
                    CalculateObjectParticipation(parent_iobj, exploded[i], m_cp_objects, out var participating);
                    m_hld_objects.Add(new HldObject(brep, exp_xform[i],
                      exploded[i].Id, (uint)exp_attr[i].LayerIndex, m_occlusion, participating));
                  }
                }
              }
            }
            else
            {
              // Any other piece goes in with its own geometry and the transform from the explode.
              CalculateObjectParticipation(parent_iobj, exploded[i], m_cp_objects, out var participating);
              m_hld_objects.Add(new HldObject(exploded[i].Geometry, exp_xform[i],
                exploded[i].Id, (uint)exp_attr[i].LayerIndex, m_occlusion, participating));
            }
          }
          continue;
        }

        // Top-level SubD: the hidden line computation needs a Brep, so
        // convert it here.
        if (rhino_object.ObjectType == Rhino.DocObjects.ObjectType.SubD)
        {
          if (rhino_object.Geometry.HasBrepForm)
          {
            if (rhino_object.Geometry is SubD subd)
            {
              // A null Brep drops the object, as for block pieces.
              Brep brep = subd.ToBrep(SubDToBrepOptions.DefaultUnpacked);
              if (brep != null)
              {
                CalculateObjectParticipation(parent_iobj, rhino_object, m_cp_objects, out var participating);
                // Top-level geometry is already in world coordinates, so it uses the identity
                // transform.
                m_hld_objects.Add(new HldObject(brep, Rhino.Geometry.Transform.Identity,
                  rhino_object.Id, (uint)rhino_object.Attributes.LayerIndex, m_occlusion, participating));
              }
            }
          }
          continue;
        }

        {
          // parent_iobj is null here, because block instances always leave the loop through the
          // continue above.
          CalculateObjectParticipation(parent_iobj, rhino_object, m_cp_objects, out var participating);
          m_hld_objects.Add(new HldObject(rhino_object.Geometry, Rhino.Geometry.Transform.Identity,
              rhino_object.Id, (uint)rhino_object.Attributes.LayerIndex, m_occlusion, participating));
        }
      }
    }

    /// <summary>
    /// Replaces the output settings for a later Draw2D without recomputing; the layer table is
    /// rebuilt because it is derived from the properties, while the hidden line result and the
    /// object lists are kept.
    /// </summary>
    public void UpdateProperties(Make2DProperties inProperties, bool isParallelView, Polyline rectPline)
    {
      m_properties = inProperties;
      m_is_parallel_view = isParallelView;
      m_view_rectangle = rectPline;
      m_layer_table = new Make2DLayerTable(m_doc, m_properties);
    }

    public void AddActiveClippingPlanes(ClippingPlaneObject[] activeCps)
    {
      m_active_cps = activeCps;
    }

    public int DotObjectsCount() => m_dot_objects.Count();
    public int AnnotationObjectsCount() => m_annotation_objects.Count();

    /// <summary>
    /// Compute HLD for the given viewport
    /// </summary>
    /// <param name="vp">compute viewport</param>
    /// <param name="description">string description</param>
    /// <param name="error">string Error</param>
    /// <returns>true on success</returns>
    public bool ComputeHld(ViewportInfo vp, string description, out string error)
    {
        // Uses the computed viewport's own id to decide which clipping planes are active.
        return ComputeHld(vp, vp.Id, description, out error);
    }

    /// <summary>
    /// Compute HLD, with additional viewport to use for generating clipping planes
    /// </summary>
    /// <param name="vp">compute viewport</param>
    /// <param name="clipViewportId">clipping plane viewport id</param>
    /// <param name="description">string description</param>
    /// <param name="error">error description</param>
    /// <returns>true on success</returns>
    public bool ComputeHld(ViewportInfo vp, Guid clipViewportId, string description, out string error)
    {
      error = null;
      // Only geometry objects count, so a selection of only annotations and dots ends here with an
      // error.
      if (m_hld_objects.Count < 1)
      {
        error = Rhino.UI.Localization.LocalizeString("No geometry was selected to Make2D. Nothing done", 1903);
        return false;
      }
      m_description = description;

      // A previous result is released and the cached bounding box reset, so Make2DBoundingBox
      // recomputes for the new drawing.
      if (m_hidden_line_drawing != null)
      {
        m_hidden_line_drawing.Dispose();
        m_bbox = Rhino.Geometry.BoundingBox.Empty;
      }
      m_hidden_line_drawing = null;
      // Tangent edges and hidden curves are computed only when the properties ask for them.
      var hld_params = new Rhino.Geometry.HiddenLineDrawingParameters()
      {
        AbsoluteTolerance = m_tolerance,
        IncludeTangentEdges = m_properties.ShowTangents,
        IncludeHiddenCurves = m_properties.CreateHidden,
        OccludingSectionOption = true
      };

      if (vp.IsPerspectiveProjection)
      {
        double t = vp.TargetDistance(false);
        double n = vp.FrustumNear;
        double f = vp.FrustumFar;
        // A target distance that is not a valid number, or lies closer than the near plane, is
        // replaced by the middle of the frustum. Example: near 1 and far 100 give a target
        // distance of 50.5.
        if (!Rhino.RhinoMath.IsValidDouble(t) || t < n)
        {
          t = 0.5 * (n + f);
          vp.SetFrustumNearFar(n, f, 0.0, 0.0, t);
        }
      }

      hld_params.SetViewport(vp);

      // Reset clipping plane object list
      m_hld_cp_objects.Clear();

      // Add clipping planes if given view ID
      var viewClippingPlanes = new List<ClippingPlaneObject>();
      // View clipping applies only when there are plane objects and a viewport id to check them
      // against; Guid.Empty turns it off.
      if (m_cp_objects != null && Guid.Empty != clipViewportId)
      {
        foreach (var clipPlaneObject in m_cp_objects)
        {
          // Check if plane is enabled in active viewport
          if (!clipPlaneObject.ClippingPlaneGeometry.ViewportIds().Contains(clipViewportId))
            continue;

          // Clipping plane enabled in current viewport - add as clipping plane
          // for hidden line drawing
          viewClippingPlanes.Add(clipPlaneObject);
          // Each plane added to the parameters gets one matching entry in m_hld_cp_objects,
          // keeping both in the same order; a depth plane adds two entries for the same object.
          var clipPlanes = new List<Plane>();
          AddObjectClipPlanes(clipPlaneObject, clipPlanes);
          foreach (var plane in clipPlanes)
          {
            hld_params.AddClippingPlane(plane);
            m_hld_cp_objects.Add(clipPlaneObject);
          }
        }
      }

      foreach (var hld_object in m_hld_objects)
      {

        // Each object is passed as its own tag, which Activate reads back through
        // SourceObject.Tag; its clip planes are only those it participates in that are also active
        // in the view.
        hld_params.AddGeometryAndPlanes(hld_object.Geom, hld_object.Xform, hld_object, hld_object.Occlusion, ViewClipPlanes(hld_object.ClippingPlaneObjects, viewClippingPlanes));
      }

      foreach (var ann in m_annotation_objects)
      {
        // Annotations are not part of the computation, so their view clip planes are stored for
        // the later IsAnnotationClipped test.
        ann.ClipPlanes = ViewClipPlanes(ann.ClippingPlaneObjects, viewClippingPlanes);
      }

      // GetCancel provides the progress reporter and the cancellation token passed to the task, so
      // Esc cancels the computation.
      var gc = new GetCancel();
      gc.SetCommandPrompt(string.Format(Rhino.UI.Localization.LocalizeString("{0} Press Esc to cancel", 1456), m_description));
      gc.ProgressReporting = true;

      // Launch computation task.
#pragma warning disable RHO002 // using tasks with Rhino does not work correctly, but there does not appear to be an alternative at the moment.
      var task = Task.Run(() => HiddenLineDrawing.Compute(hld_params, includeLargeEdges: true, gc.Progress, gc.Token), gc.Token);
#pragma warning restore RHO002
      // Wait blocks until the task finishes or is cancelled; only a Success result reads the
      // task's drawing.
      var rc = gc.Wait(task, m_doc);
      bool rs = false;
      if (rc == Rhino.Commands.Result.Success)
      {
        m_hidden_line_drawing = task.Result;
        rs = m_hidden_line_drawing != null;
        if (!rs)
        {
          error = Rhino.UI.Localization.LocalizeString("Make2D failed. Nothing done", 1904);
        }
      }

      // Also covers cancellation, failure and an empty result; this message replaces any earlier
      // one.
      if ((m_hidden_line_drawing == null) || (m_hidden_line_drawing.Segments.Count() < 1))
      {
        error = Rhino.UI.Localization.LocalizeString("No output geometry found. Nothing done", 1905);
        rs = false;
      }

      // Rejoin visible chains that were split, e.g. at clipping plane intersections.
      if (m_hidden_line_drawing is not null) 
        {
          // Runs whenever a drawing exists, even one that produced no segments.
          m_hidden_line_drawing.RejoinCompatibleVisible();
        }
      return rs;
    }

    /// <summary>
    /// Makes the bounding box use this world-space box for annotations; since Make2DBoundingBox
    /// caches its result, the box only takes effect if set before that cache is filled.
    /// </summary>
    public void SetWorldAnnotationBoundingBox(BoundingBox box)
    {
      m_world_ann_box = box;
      m_use_world_ann_box = true;
    }

    public BoundingBox Make2DBoundingBox()
    {
      // Computed once per drawing and then cached; reads m_hidden_line_drawing, so a successful
      // ComputeHld must come first.
      if (!m_bbox.IsValid)
      {
        // Hidden curves count toward the box only when they are being created.
        m_bbox = m_hidden_line_drawing.BoundingBox(m_properties.CreateHidden);
        UnionAnnotationBox(ref m_bbox);
      }
      return m_bbox;
    }

    /// <summary>
    /// Returns true when something was merged in the world-box case; otherwise the result is that
    /// of GetUnionAnnotationBox, which always returns true.
    /// </summary>
    bool UnionAnnotationBox(ref BoundingBox box)
    {
      if (m_use_world_ann_box)
      {
        var corners = m_world_ann_box.GetCorners();
        if (null != corners)
        {
          // The eight corners of the world box are moved into hidden-line space and rebounded, so
          // the merged box stays axis-aligned there.
          box.Union(new BoundingBox(corners, m_hidden_line_drawing.WorldToHiddenLine));
          return true;
        }
      }
      else
      {
        if (GetUnionAnnotationBox(ref box))
          return true;
      }

      return false;
    }

    private bool GetUnionAnnotationBox(ref BoundingBox box)
    {
      // Unclipped annotations add their box in hidden-line space; dots add theirs only for
      // parallel projections, matching what Activate outputs.
      foreach (var ann in m_annotation_objects)
      {
        if (ann.Annotation == null)
          continue;
        if (IsAnnotationClipped(ann))
          continue;
        if (HLR_FlatToView(ann, m_hidden_line_drawing.Viewport))
          box.Union(ann.Annotation.Geometry.GetBoundingBox(m_hidden_line_drawing.WorldToHiddenLine));
      }
      foreach (var dot in m_dot_objects)
      {
        if (dot.Dot == null)
          continue;
        if (m_hidden_line_drawing.Viewport.IsParallelProjection)
          box.Union(dot.Dot.Geometry.GetBoundingBox(m_hidden_line_drawing.WorldToHiddenLine));
      }
      return true;
    }

    /// <summary>
    /// Adds, in world coordinates, the boxes of unclipped annotations that lie flat to the given
    /// view plane and of every dot, each moved by its own transform.
    /// </summary>
    void GetWorldAnnotationBox(ref BoundingBox box, Plane planViewPlane)
    {
      foreach (var ann in m_annotation_objects)
      {
        if (ann.Annotation == null || ann.Annotation.Geometry == null)
          continue;
        if (IsAnnotationClipped(ann))
          continue;
        if (!HLR_FlatToView(ann.Normal, planViewPlane.Normal))
          continue;
        // The box is taken in the annotation's own coordinates and then moved into world space by
        // its transform.
        var bbox = ann.Annotation.Geometry.GetBoundingBox(true);
        bbox.Transform(ann.Xform);
        box.Union(bbox);
      }
      foreach (var dot in m_dot_objects)
      {
        if (dot.Dot == null || dot.Dot.Geometry == null)
          continue;
        var bbox = dot.Dot.Geometry.GetBoundingBox(true);
        bbox.Transform(dot.Xform);
        box.Union(bbox);
      }
    }

    /// <summary>
    /// Collects the world box of annotations facing any of three axis views: the plane built here,
    /// world XY and world YZ. Dots are added for each plane, which changes nothing after the first
    /// union.
    /// </summary>
    public BoundingBox AnnotationBoxWorldAxisViews()
    {
      BoundingBox bbox = Rhino.Geometry.BoundingBox.Empty;

      Plane[] pViewPlanes = new Plane[3];
      // Plane spanned by the world X and Z axes; its normal is X cross Z, which is minus Y.
      Plane cPlane = new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.ZAxis);
      pViewPlanes[0] = cPlane;
      pViewPlanes[1] = Plane.WorldXY;
      pViewPlanes[2] = Plane.WorldYZ;

      for (int i=0; i < 3; i++)
      {
        GetWorldAnnotationBox(ref bbox, pViewPlanes[i]);
      }
      return bbox;
    }

    /// <summary>
    /// Places the drawing at basePoint with a fixed scale; with BottomLeft the scaled box minimum
    /// lands on basePoint, with any other placement the hidden-line origin does.
    /// </summary>
    public void Draw2D(Point2d basePoint, Plane drawPlane, JustificationStyle placement, double scaleFactor, bool isView)
    {
      if (m_hidden_line_drawing == null)
        throw new NullReferenceException(Rhino.UI.Localization.LocalizeString("Draw2D called with null m_hidden_line_drawing", g_assembly, 804));
      
      // Drops the hidden-line depth so output lies on world XY before scaling and placement.
      Transform hld_to_page = Rhino.Geometry.Transform.PlanarProjection(Plane.WorldXY);
      var box = Make2DBoundingBox();

      Transform plane_to_plane = Rhino.Geometry.Transform.PlaneToPlane(Plane.WorldXY, drawPlane);

      Vector2d translateVector = new Vector2d(basePoint.X, basePoint.Y);
      if (placement == JustificationStyle.BottomLeft)
        translateVector -= scaleFactor * new Vector2d(box.Min.X, box.Min.Y);
      Transform translate = Rhino.Geometry.Transform.Translation(new Vector3d(translateVector.X, translateVector.Y, 0));

      Transform sc = Rhino.Geometry.Transform.Scale(Point3d.Origin, scaleFactor);
      // Transforms apply right to left: project, scale about the origin, translate, then map world
      // XY onto drawPlane.
      hld_to_page = plane_to_plane * translate  * sc * hld_to_page;
      Activate(m_hidden_line_drawing, m_layer_table, m_annotation_objects.ToArray(), m_dot_objects.ToArray(), hld_to_page, isView);
    }

    /// <summary>
    /// Fits the drawing into a rectangle of size diagonal whose corner is basePoint, centring it
    /// there; returns false when no drawing was computed.
    /// </summary>
    public bool Draw2D(Point2d basePoint, Plane drawPlane, JustificationStyle placement, Vector2d diagonal, bool isView)
    {
      if (m_hidden_line_drawing == null)
        return false;

      // compute a scale that fits to the bounding box
      var box = Make2DBoundingBox();
      // Scale is the smaller of the width and height ratios, and a zero extent is ignored.
      // Example: a 20 by 10 box into 100 by 100 gives 5 and 10, so 5.
      double scale = double.MaxValue;
      if (box.Diagonal[0] > 0)
        scale = diagonal.X / box.Diagonal[0];
      if (box.Diagonal[1] > 0)
      {
        double sy = diagonal.Y / box.Diagonal[1];
        scale = Math.Min(scale, sy);
      }

      // When both extents are zero the scale is still MaxValue and is replaced by 1.
      if (Object.Equals(scale, double.MaxValue))
        scale = 1.0;

      // compute plane to plane transform for the future placement of geometry
      Transform plane_to_plane = Rhino.Geometry.Transform.PlaneToPlane(Plane.WorldXY, drawPlane);

      // make projection
      Transform hld_to_page = Rhino.Geometry.Transform.PlanarProjection(Plane.WorldXY);

      // scale to fit
      Transform scale_to_fit = Rhino.Geometry.Transform.Scale(Plane.WorldXY, scale, scale, scale);


      // Center the output bounding box about the world origin
      Vector2d to_world_origin = new Vector2d(box.Center.X, box.Center.Y);
      to_world_origin *= -1.0;
      Transform center_in_xy = Rhino.Geometry.Transform.Translation(to_world_origin.X, to_world_origin.Y, 0);

      // translate center to base point
      Vector2d to_base_point = new Vector2d(basePoint.X + 0.5 * diagonal.X, basePoint.Y + 0.5 * diagonal.Y);
      Transform translate = Rhino.Geometry.Transform.Translation(to_base_point.X, to_base_point.Y, 0);

      // create hld to page transform
      hld_to_page = plane_to_plane * translate * scale_to_fit * center_in_xy * hld_to_page;

      // Order of hld_to_page, right to left: project, centre, scale, move to the rectangle centre,
      // map onto drawPlane.
      Activate(m_hidden_line_drawing, m_layer_table, m_annotation_objects.ToArray(),
        m_dot_objects.ToArray(), hld_to_page, isView);


      return true;
    }

    bool IsAnnotationClipped(HldAnnotation annote)
    {
      // An annotation with no clip planes, or whose geometry is not an AnnotationBase, is never
      // clipped.
      if (null == annote.ClipPlanes || 0 == annote.ClipPlanes.Count)
        return false;
      var note = annote.Annotation.Geometry as AnnotationBase;
      if (null == note)
        return false;
      Point3d item;
      Plane p = note.Plane;
      // Only the annotation plane's origin, moved by the annotation's transform, is tested, not
      // its full extent.
      item = p.Origin;
      item.Transform(annote.Xform);
      foreach (Plane pln in annote.ClipPlanes)
      {
        // Any plane with the point more than the tolerance on its positive side clips the
        // annotation. Example with tolerance 0.01: a distance of 0.5 clips, a distance of -3 does
        // not.
        if (pln.DistanceTo(item) > m_tolerance)
          return true;
      }
      return false;
    }

    bool HLR_FlatToView(HldAnnotation ha, ViewportInfo view)
    {
      // Returns true for every annotation and viewport.
      return true;
    }

    bool HLR_FlatToView(Vector3d annNormal, Vector3d cplaneNormal)
    {
      // Flat means the dot product of the normals exceeds 0.01. Example: unit normals (0,0,1) and
      // (0,0,1) give 1, flat; opposite normals give -1 and perpendicular ones 0, both not flat.
      return (annNormal * cplaneNormal) > Math.Abs(0.01);
    }

    /// <summary>
    /// Writes the drawing into the document in this order: curves, section hatches, points, groups,
    /// view rectangle, annotations and dots, selecting each new object. hldToPage maps hidden-line
    /// space to the page, while xf also includes the world-to-hidden-line step for objects still in
    /// world coordinates.
    /// </summary>
    void Activate(HiddenLineDrawing hld, Make2DLayerTable layerTable, HldAnnotation[] annotation, HldDot[] dot, Transform hldToPage, bool isView)
    {
      bool IsUnset(Color color)
      {
        // A color counts as unset when it is empty or fully transparent; unset section style
        // colors are not applied to hatches.
        return color.IsEmpty || color.A == 0;
      }

      Transform xf = hldToPage * hld.WorldToHiddenLine;

      // Move annotations down to zero if lower left alignment option is true
      Transform translate_DLeft = Transform.Identity;
      // For a view, the rectangle is moved to page coordinates and a shift is built that brings
      // its lower-left corner to the origin; the shift is folded into xf and applied separately to
      // curves and points. Example: rectangle minimum (3,-2) gives a translation of (-3,2).
      if (m_view_rectangle != null && isView)
      {
        m_view_rectangle.Transform(xf);
        Point3d min_point = m_view_rectangle.BoundingBox.Min;
        translate_DLeft = Rhino.Geometry.Transform.Translation(Point3d.Origin - min_point);
        xf = translate_DLeft * xf;
      }

      // Track group membership for each created curve. Each curve is
      // mapped to the GUID of its source object or block instance.
      Dictionary<Guid, Guid> curveToGroupSource = new Dictionary<Guid, Guid>();

      // Section curves of clipped objects whose section style has a hatch,
      // keyed by (clip plane index, object id).
      var spSectionCurves = new Dictionary<(int clipPlaneIndex, Guid pieceId), (List<Curve> curves, int layerIndex)>();

      // Output Visibility Curves
      foreach (var hld_curve in hld.Segments)
      {
        if (hld_curve == null)
          continue; // should never happen
        if (hld_curve.ParentCurve == null)
          continue;
        // Curves with no silhouette type are never output.
        if (hld_curve.ParentCurve.SilhouetteType == SilhouetteType.None)
          continue;

        HiddenLineCurveOutputType curveType;
        
        // Section outlines need CreateSection and tangents need ShowTangents, with hidden variants
        // also needing CreateHidden; plane silhouettes are never output. Other visible curves
        // become scene silhouettes when that is enabled and the curve is one, otherwise plain
        // visible lines.
        if (hld_curve.ParentCurve.SilhouetteType == SilhouetteType.SectionOutline)
        {
          if (layerTable.CreateSection && hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible)
            curveType = HiddenLineCurveOutputType.VisibleCutPlane;
          else if (layerTable.CreateSection && layerTable.CreateHidden && hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Hidden)
            curveType = HiddenLineCurveOutputType.HiddenCutPlane;
          else
            curveType = HiddenLineCurveOutputType.None;
        }
        else if (hld_curve.ParentCurve.SilhouetteType == SilhouetteType.Plane)
        {
          curveType = HiddenLineCurveOutputType.None;
        }
        else if (hld_curve.ParentCurve.SilhouetteType == SilhouetteType.Tangent)
        {
          if (layerTable.ShowTangents && hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible)
            curveType = HiddenLineCurveOutputType.VisibleTangent;
          else if (layerTable.ShowTangents && layerTable.CreateHidden && hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Hidden)
            curveType = HiddenLineCurveOutputType.HiddenTangent;
          else
            curveType = HiddenLineCurveOutputType.None;
        }
        else if (hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible)
        {
          if (m_properties.CreateSceneSilhouette && hld_curve.IsSceneSilhouette)
            curveType = HiddenLineCurveOutputType.VisibleSceneSilhouette;
          else
            curveType = HiddenLineCurveOutputType.VisibleLine;
        }
        else if (layerTable.CreateHidden && hld_curve.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Hidden)
          curveType = HiddenLineCurveOutputType.HiddenLine;
        else
          curveType = HiddenLineCurveOutputType.None;
        if (curveType == HiddenLineCurveOutputType.None)
          continue;

        // Stays -1, so the curve is skipped, when the curve has no HldObject tag or its source is
        // no longer in the document.
        var sourceLayerIndex = -1;
        var attribs = new ObjectAttributes();

        var sourceObject = hld_curve.ParentCurve.SourceObject;
        var hld_object = sourceObject == null ?  null :  sourceObject.Tag as HldObject;
        if (hld_object != null)
        {
          var src = m_doc.Objects.Find(hld_object.Id);
          // Pieces from an exploded InstanceObject keep their source layer in
          // hld_object.LayerIndex.
          if (src is InstanceObject)
          {
            // For a source that is a block instance the piece's stored layer is used and the
            // attributes stay default.
            sourceLayerIndex = (int)hld_object.LayerIndex;
          }
          else if (src != null)
          {
            sourceLayerIndex = src.Attributes.LayerIndex;
            // attribs is a copy of the source object's attributes: the changes below are for the
            // output curves and are never committed to the source object.
            attribs = src.Attributes;
            // Output curves carry no material.
            attribs.MaterialIndex = -1;

            // Some curves don't take the decorations (ie. point or annotations), so remove them
            if (!(src.Geometry is Curve))
              attribs.ObjectDecoration = ObjectDecoration.None;

            // ByRhinoObjects: the curve is moved to an output layer, so values the source took
            // from its own layer are written onto the curve as object values and its look follows
            // the source.
            if (m_properties.OutputProperties == OutputProperties.ByRhinoObjects)
            {
              // Color
              if (src.Attributes.ColorSource == ObjectColorSource.ColorFromLayer)
              {
                attribs.ColorSource = ObjectColorSource.ColorFromObject;
                attribs.ObjectColor = m_doc.Layers[sourceLayerIndex].Color;
              }

              // Linetype. in case of "CreateHidden" == false we want to skip adjusting linetype for hidden lines/edges
              var keepLinetypeforHiddenLines = curveType
                is HiddenLineCurveOutputType.HiddenLine
                or HiddenLineCurveOutputType.HiddenTangent
                or HiddenLineCurveOutputType.HiddenCutPlane;
              if (!keepLinetypeforHiddenLines && (src.Attributes.LinetypeSource == ObjectLinetypeSource.LinetypeFromLayer))
              {
                attribs.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
                attribs.LinetypeIndex = m_doc.Layers[sourceLayerIndex].LinetypeIndex;
                attribs.RemoveCustomLinetype();
              }

              // Plot color
              if (src.Attributes.PlotColorSource == ObjectPlotColorSource.PlotColorFromLayer)
              {
                attribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
                attribs.PlotColor = m_doc.Layers[sourceLayerIndex].PlotColor;
              }
              // Plot weight
              if (hld_curve.ParentCurve.SilhouetteType == SilhouetteType.SectionOutline ||
                curveType == HiddenLineCurveOutputType.VisibleSceneSilhouette)
              {
                //for cut planes and scene silhouette lines, we don't want to use the object's plot weight
                attribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromLayer;
              }
              else if (src.Attributes.PlotWeightSource == ObjectPlotWeightSource.PlotWeightFromLayer)
              {
                attribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject;
                attribs.PlotWeight = m_doc.Layers[sourceLayerIndex].PlotWeight;
              }
            }
            else if (m_properties.OutputProperties == OutputProperties.ByOutputLayers)
            {
              // Default the attributes since we are using our own output layers
              attribs.ColorSource = ObjectColorSource.ColorFromLayer;
              // ByOutputLayers: color, linetype and plot values all follow the output layer, with
              // the linetype pattern scale reset to 1.
              attribs.LinetypeSource = ObjectLinetypeSource.LinetypeFromLayer;
              attribs.LinetypePatternScale = 1.0;
              attribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromLayer;
              attribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromLayer;
            }
          }
        }

        if (sourceLayerIndex < 0)
          continue;

        // A negative result from the layer table leaves attribs.LayerIndex unchanged.
        int output_layer_index = layerTable.GetLayerIndex(sourceLayerIndex, curveType);
        if (output_layer_index >= 0)
          attribs.LayerIndex = output_layer_index;

        // don't carry source objects group membership to the created curves
        attribs.RemoveFromAllGroups();

        // Visible section outlines of objects whose section style uses a hatch
        // are collected so a hatch can be built from them.
        bool spSection = false;
        int spClipPlaneIndex = 0;
        // Hatch collection only applies to visible cut-plane curves in parallel projections.
        if (curveType == HiddenLineCurveOutputType.VisibleCutPlane
            && hld_object != null
            && hld.Viewport.IsParallelProjection)
        {
          var src = m_doc.Objects.Find(hld_object.Id);
          ClippingPlaneObject cpObject = null;
          // ClippingPlaneIndex follows the order in which ComputeHld added the planes, so
          // m_hld_cp_objects gives the owning object; an out-of-range index gives none and no
          // hatch.
          var planeIndex = hld_curve.ParentCurve.ClippingPlaneIndex;
          if (m_hld_cp_objects != null && planeIndex >= 0 && planeIndex < m_hld_cp_objects.Count)
            cpObject = m_hld_cp_objects[planeIndex];
          if (src != null && cpObject != null)
          {
            var secStyle = src.Attributes.ComputedSectionStyle(m_doc, cpObject.Attributes, true, Guid.Empty);
            // A hatch is wanted when the computed section style has a hatch pattern and the object
            // is solid or the style fills closed curves.
            if (secStyle != null && secStyle.HatchIndex >= 0
              && (src.IsSolid || secStyle.SectionFillRule == ObjectSectionFillRule.ClosedCurves))
            {
              spSection = true;
              spClipPlaneIndex = planeIndex;
            }
          }
        }

        var newCurve = hld_curve.CurveGeometry.DuplicateCurve();
        if (newCurve == null)
          continue; // should never happen
        // Segment geometry is already in hidden-line space, so only hldToPage and the lower-left
        // shift are applied, not xf.
        newCurve.Transform(hldToPage);

        newCurve.RemoveShortSegments(RhinoMath.ZeroTolerance);
        newCurve.Transform(translate_DLeft);
        // The same curve instance is stored for hatching and also added below as an output curve.
        if (spSection)
        {
          // Curves are gathered per clipping plane index and source object; the output layer of
          // the first curve for a key is kept for its hatch.
          var key = (spClipPlaneIndex, hld_object.Id);
          if (!spSectionCurves.TryGetValue(key, out var spCurves))
          {
            spCurves = (new List<Curve>(), attribs.LayerIndex);
            spSectionCurves[key] = spCurves;
          }
          spCurves.curves.Add(newCurve);
        }
        var newId = m_doc.Objects.AddCurve(newCurve, attribs);
        m_doc.Objects.Select(newId);

        // Simplified copy used for the additional curves below
        var simplified = newCurve.Simplify(
            CurveSimplifyOptions.All,
            m_doc.ModelAbsoluteTolerance,
            m_doc.ModelAngleToleranceRadians);
        // The simplified curve is only used for the extra copies below; the curve already added
        // keeps its original form.
        if (simplified != null)
          newCurve = simplified;

        // Map the new curve to its source object, or to the block instance
        // it came from, so it can be grouped accordingly.
        if (hld_object != null && curveType != HiddenLineCurveOutputType.VisibleSceneSilhouette)
        {
          var source = m_doc.Objects.Find(hld_object.Id);
          // Pieces of block definitions map to the instance id in their block data, so all pieces
          // of one instance share a group; other objects map to themselves, and scene silhouettes
          // are not mapped here.
          bool is_instance = source.IsInstanceDefinitionGeometry;
          bool blockFound = false;
          if (is_instance)
          {
            var blockData = source.Geometry.UserData.Find(typeof(Make2DBlockData)) as Make2DBlockData;
            if (blockData != null)
            {
              var instanceGuid = blockData.InstanceGuid;
              if (!instanceGuid.IsEmpty())
              {
                curveToGroupSource.Add(newId, instanceGuid);
                blockFound = true;
              }
            }
          }
          else if (!blockFound)
            curveToGroupSource.Add(newId, source.Id);
        }
        // A visible scene silhouette is also output on the visible-line layer, so both layers
        // carry it; only that copy is mapped for grouping.
        if (curveType == HiddenLineCurveOutputType.VisibleSceneSilhouette)
        {
          // Copy the silhouette lines to the VisibleLine layer as well
          curveType = HiddenLineCurveOutputType.VisibleLine;
          output_layer_index = layerTable.GetLayerIndex(sourceLayerIndex, curveType);
          if (output_layer_index >= 0)
          {
            attribs.LayerIndex = output_layer_index;
            var newVId = m_doc.Objects.AddCurve(newCurve, attribs);
            m_doc.Objects.Select(newVId);

            if (hld_object != null)
            {
              var source = m_doc.Objects.Find(hld_object.Id);
              bool is_instance = source.IsInstanceDefinitionGeometry;
              bool blockFound = false;
              if (is_instance)
              {
                var blockData = source.Geometry.UserData.Find(typeof(Make2DBlockData)) as Make2DBlockData;
                if (blockData != null)
                {
                  var instanceGuid = blockData.InstanceGuid;
                  if (!instanceGuid.IsEmpty())
                  {
                    curveToGroupSource.Add(newVId, instanceGuid);
                    blockFound = true;
                  }
                }
              }
              else if (!blockFound)
                curveToGroupSource.Add(newVId, source.Id);
            }
          }
        }
        
        // planesection silhouette, need this in the layer manager
        if (curveType == HiddenLineCurveOutputType.VisibleCutPlane && hld_curve.IsSceneSilhouette)
        {
          // A cut-plane curve that is also a scene silhouette gets a second copy on the scene
          // silhouette layer.
          curveType = HiddenLineCurveOutputType.VisibleSceneSilhouette;
          output_layer_index = layerTable.GetLayerIndex(sourceLayerIndex, curveType);
          if (output_layer_index >= 0)
          {
            attribs.LayerIndex = output_layer_index;
            var newVId = m_doc.Objects.AddCurve(newCurve, attribs);
            m_doc.Objects.Select(newVId);

            if (hld_object != null)
            {
              var source = m_doc.Objects.Find(hld_object.Id);
              bool is_instance = source.IsInstanceDefinitionGeometry;
              bool blockFound = false;
              if (is_instance)
              {
                var blockData = source.Geometry.UserData.Find(typeof(Make2DBlockData)) as Make2DBlockData;
                if (blockData != null)
                {
                  var instanceGuid = blockData.InstanceGuid;
                  if (!instanceGuid.IsEmpty())
                  {
                    curveToGroupSource.Add(newVId, instanceGuid);
                    blockFound = true;
                  }
                }
              }
              else if (!blockFound)
                curveToGroupSource.Add(newVId, source.Id);
            }
          }
        }
    }

      // Hatch the collected section outlines, per object and clipping plane.
      foreach (var spKv in spSectionCurves)
      {
        var (spCurves, spLayerIndex) = spKv.Value;
        int spClipPlaneIndex = spKv.Key.clipPlaneIndex;
        Guid spObjectId = spKv.Key.pieceId;
        // The section style is computed again from the source object and the clipping plane's
        // attributes; a source no longer found is skipped.
        var spObject = m_doc.Objects.Find(spObjectId);
        if (spObject == null)
          continue;
        ClippingPlaneObject cpObject = null;
        if (m_hld_cp_objects != null && spClipPlaneIndex >= 0 && spClipPlaneIndex < m_hld_cp_objects.Count)
          cpObject = m_hld_cp_objects[spClipPlaneIndex];
        if (cpObject == null)
          continue;
        var secStyle = spObject.Attributes.ComputedSectionStyle(m_doc, cpObject.Attributes, true, Guid.Empty);
        if (secStyle == null || secStyle.HatchIndex < 0)
          continue;
        // join the piece curves into loops
        var spLoops = Rhino.Geometry.Curve.JoinCurves(spCurves, m_doc.ModelAbsoluteTolerance);
        // Joining uses the model tolerance; the pieces of one outline may not all close into
        // loops.
        if (spLoops == null || spLoops.Length == 0)
          continue;

        // create region hatches from closed loops only
        var spRegions = new List<Curve>();
        // Loops that stay open cannot bound a hatch and are dropped.
        foreach (var l in spLoops)
        {
          if (l != null && l.IsClosed)
            spRegions.Add(l);
        }
        if (spRegions.Count == 0)
          continue;

        var spHatches = Rhino.Geometry.Hatch.Create(
          spRegions, secStyle.HatchIndex, secStyle.HatchRotationRadians, secStyle.HatchScale, m_doc.ModelAbsoluteTolerance);
        if (spHatches == null || spHatches.Length == 0)
          continue;

        // hatch attributes - follow the source
        var spAttribs = spObject.Attributes.Duplicate();
        // Hatches go to the layer of their section curves, with no material and no group
        // membership.
        spAttribs.MaterialIndex = -1;
        spAttribs.LayerIndex = spLayerIndex;
        spAttribs.RemoveFromAllGroups();
        // Same resolving of layer-based values as for curves, read from the source object's own
        // layer.
        if (m_properties.OutputProperties == OutputProperties.ByRhinoObjects)
        {
          var objectLayer = m_doc.Layers[spObject.Attributes.LayerIndex];
          if (spObject.Attributes.ColorSource == ObjectColorSource.ColorFromLayer)
          {
            spAttribs.ColorSource = ObjectColorSource.ColorFromObject;
            spAttribs.ObjectColor = objectLayer.Color;
          }
          if (spObject.Attributes.LinetypeSource == ObjectLinetypeSource.LinetypeFromLayer)
          {
            spAttribs.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
            spAttribs.LinetypeIndex = objectLayer.LinetypeIndex;
            spAttribs.RemoveCustomLinetype();
          }
          if (spObject.Attributes.PlotColorSource == ObjectPlotColorSource.PlotColorFromLayer)
          {
            spAttribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
            spAttribs.PlotColor = objectLayer.PlotColor;
          }
          if (spObject.Attributes.PlotWeightSource == ObjectPlotWeightSource.PlotWeightFromLayer)
          {
            spAttribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject;
            spAttribs.PlotWeight = objectLayer.PlotWeight;
          }
        }
        // Section style values then override the source values one by one, each only when the
        // style sets it.
        if (secStyle.HatchPatternPlotWeightMillimeters > -1.1)
        {
          spAttribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject;
          spAttribs.PlotWeight = secStyle.HatchPatternPlotWeightMillimeters;
        }
        if (!IsUnset(secStyle.HatchPatternColor))
        {
          spAttribs.ColorSource = ObjectColorSource.ColorFromObject;
          spAttribs.ObjectColor = secStyle.HatchPatternColor;
        }
        if (!IsUnset(secStyle.HatchPatternPrintColor))
        {
          spAttribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
          spAttribs.PlotColor = secStyle.HatchPatternPrintColor;
        }
        if (!IsUnset(secStyle.BackgroundFillColor))
        {
          spAttribs.HatchBackgroundFillColor = secStyle.BackgroundFillColor;
        }
        if (!IsUnset(secStyle.BackgroundFillPrintColor))
        {
          spAttribs.HatchBackgroundFillPrintColor = secStyle.BackgroundFillPrintColor;
        }
        // Boundary colors fall back to the layer when the style leaves them unset.
        spAttribs.HatchBoundaryVisible = secStyle.BoundaryVisible;
        if (!IsUnset(secStyle.BoundaryColor))
        {
          spAttribs.HatchBoundaryColorSource = ItemColorSource.ColorFromObject;
          spAttribs.HatchBoundaryColor = secStyle.BoundaryColor;
        }
        else
        {
          spAttribs.HatchBoundaryColorSource = ItemColorSource.ColorFromLayer;
        }
        if (!IsUnset(secStyle.BoundaryPrintColor))
        {
          spAttribs.HatchBoundaryPlotColorSource = ItemColorSource.ColorFromObject;
          spAttribs.HatchBoundaryPlotColor = secStyle.BoundaryPrintColor;
        }
        else
        {
          spAttribs.HatchBoundaryPlotColorSource = ItemColorSource.ColorFromLayer;
        }
        spAttribs.HatchBoundaryPlotWeightMillimeters = secStyle.BoundaryPlotWeightMillimeters;
        // A boundary linetype from the style is set as a custom linetype on the hatch attributes.
        var spHatchLinetype = secStyle.GetBoundaryLinetype();
        if (spHatchLinetype != null)
        {
          spAttribs.SetCustomLinetype(spHatchLinetype);
          spAttribs.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject;
        }

        foreach (var spHatch in spHatches)
        {
          if (spHatch == null)
            continue;
          var spHatchId = m_doc.Objects.AddHatch(spHatch, spAttribs);
          if (spHatchId != Guid.Empty)
          {
            m_doc.Objects.Select(spHatchId);
            // Hatches are grouped with their source object.
            curveToGroupSource[spHatchId] = spObject.Id;
          }
        }
      }

      // Output Visibility Points
      foreach (var hld_point in hld.Points)
      {
        if (hld_point == null)
          continue; // should never happen

        HiddenLineCurveOutputType pointType;

        // Visible points go to the visible-line output, hidden ones to the hidden-line output, and
        // any other visibility gets None.
        if (hld_point.PointVisibility == HiddenLineDrawingPoint.Visibility.Visible)
          pointType = HiddenLineCurveOutputType.VisibleLine;
        else if (hld_point.PointVisibility == HiddenLineDrawingPoint.Visibility.Hidden)
          pointType = HiddenLineCurveOutputType.HiddenLine;
        else
          pointType = HiddenLineCurveOutputType.None;

        var sourceLayerIndex = -1;
        var attribs = new ObjectAttributes();
        var sourceObject = hld_point.SourceObject;
        var hld_object = sourceObject == null ? null : sourceObject.Tag as HldObject;
        if (hld_object != null)
        {
          RhinoObject source = m_doc.Objects.Find(hld_object.Id);
          // Same source and attribute rules as for curves, without any linetype handling in
          // ByRhinoObjects.
          if (source is InstanceObject)
          {
            sourceLayerIndex = (int)hld_object.LayerIndex;
          }
          else if(source != null)
          {
            sourceLayerIndex = source.Attributes.LayerIndex;
            // As with curves, attribs is a copy of the source object's attributes.
            attribs = source.Attributes;
            attribs.MaterialIndex = -1;

            // Override color and style from parent
            if (m_properties.OutputProperties == OutputProperties.ByRhinoObjects)
            {
              // Color
              if (source.Attributes.ColorSource == ObjectColorSource.ColorFromLayer)
              {
                attribs.ColorSource = ObjectColorSource.ColorFromObject;
                attribs.ObjectColor = m_doc.Layers[sourceLayerIndex].Color;
              }

              // Plot color
              if (source.Attributes.PlotColorSource == ObjectPlotColorSource.PlotColorFromLayer)
              {
                attribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject;
                attribs.PlotColor = m_doc.Layers[sourceLayerIndex].PlotColor;
              }
              // Plot weight
              if (source.Attributes.PlotWeightSource == ObjectPlotWeightSource.PlotWeightFromLayer)
              {
                attribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject;
                attribs.PlotWeight = m_doc.Layers[sourceLayerIndex].PlotWeight;
              }
            }
            else if (m_properties.OutputProperties == OutputProperties.ByOutputLayers)
            {
              // Default the attributes since we are using our own output layers
              attribs.ColorSource = ObjectColorSource.ColorFromLayer;
              attribs.LinetypeSource = ObjectLinetypeSource.LinetypeFromLayer;
              attribs.PlotColorSource = ObjectPlotColorSource.PlotColorFromLayer;
              attribs.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromLayer;
            }
          }
        }

        if (sourceLayerIndex < 0)
          continue;

        int output_layer_index = layerTable.GetLayerIndex(sourceLayerIndex, pointType);
        if (output_layer_index >= 0)
          attribs.LayerIndex = output_layer_index;

        // don't carry source objects group membership to the created points
        attribs.RemoveFromAllGroups();

        // Points are moved like curves: hldToPage, then the lower-left shift.
        Point3d point = hld_point.Location;
        point.Transform(hldToPage);
        point.Transform(translate_DLeft);
        Guid id = m_doc.Objects.AddPoint(point, attribs);
        m_doc.Objects.Select(id);

        // Map the new point to its source object for grouping.
        if (hld_object != null && pointType != HiddenLineCurveOutputType.VisibleSceneSilhouette)
        {
          RhinoObject source = m_doc.Objects.Find(hld_object.Id);
          curveToGroupSource.Add(id, source.Id);
        }
      }

      // Build one group per source object or block instance.
      if (m_properties.CreateGroup)
      {
        // One group per source id, created on first use: instances name it after their definition,
        // other objects after their name, and a source no longer found gets an unnamed group.
        // Example: three curves from one instance end up in one group.
        var sourceToGroup = new Dictionary<Guid, int>();
        foreach (var kv in curveToGroupSource)
        {
          var srcId = kv.Value;
          if (!sourceToGroup.TryGetValue(srcId, out var gIndex))
          {
            var srcObj = m_doc.Objects.Find(srcId);
            if (srcObj != null)
            {
              if (srcObj is InstanceObject iobj)
                gIndex = m_doc.Groups.Add(iobj.InstanceDefinition.Name);
              else
                gIndex = m_doc.Groups.Add(srcObj.Name);
            }
            else
            {
              gIndex = m_doc.Groups.Add();
            }
            sourceToGroup.Add(srcId, gIndex);
          }
          m_doc.Groups.AddToGroup(gIndex, kv.Key);
        }
      }

      // Output Visibility Rectangle
      if (m_properties.ShowViewRectangle)
      {
        // The rectangle is drawn only for the perspective layout, or for the CPlane layout when
        // the view is parallel.
        if (m_properties.LayoutStyle == LayoutStyle.Perspective ||
          (m_properties.LayoutStyle == LayoutStyle.CPlane && m_is_parallel_view) )
        {
          if (m_view_rectangle != null)
          {
            // The rectangle's output layer is looked up with source layer 0.
            var output_layer_index = layerTable.GetLayerIndex(0, HiddenLineCurveOutputType.Rectangle);
            ObjectAttributes attribs = new ObjectAttributes();
            if (output_layer_index >= 0)
              attribs.LayerIndex = output_layer_index;
            // translate_DLeft is the identity unless Activate runs for a view, in which case the
            // rectangle has already been moved by xf above.
            m_view_rectangle.Transform(translate_DLeft);
            Guid rectId = m_doc.Objects.AddPolyline(m_view_rectangle, attribs);
            m_doc.Objects.Select(rectId);
          }
        }
      }

      // Output annotations
      int dimensions_skipped = 0;
      foreach (var ha in annotation)
      {
        if (ha.Annotation == null)
          continue;
        // Clipped annotations are not output, matching the bounding box.
        if (IsAnnotationClipped(ha))
          continue;
        if(false == HLR_FlatToView(ha, hld.Viewport))
        {
          // we can't add non-plannar annotations (model space dimensions, ...)
          dimensions_skipped++;
          continue;
        }

        HiddenLineCurveOutputType curveType = HiddenLineCurveOutputType.Annotation;
        // Every annotation goes to the output layer given for its source layer and the Annotation
        // type.
        int output_layer_index = layerTable.GetLayerIndex((int)ha.LayerIndex, curveType);

        TextEntity note = ha.Annotation.DuplicateGeometry() as TextEntity;
        if (note != null)
        {
          // Text fields are only evaluated for text that came from a block, with the top and
          // immediate parent instances as context; the result replaces the text when non-empty and
          // different.
          if (ha.Parent is not null)
          {
            // Evaluate any %<...>% fields in the note text using the
            // block instance as context.
            string originalText = note.PlainTextWithFields;
            if (!string.IsNullOrEmpty(originalText) && originalText.Contains("%<"))
            {
              string evaluated = RhinoApp.ParseTextField(originalText, ha.Annotation, ha.Parent, ha.ImmediateParent);
              if (!string.IsNullOrEmpty(evaluated) && evaluated != originalText)
                note.PlainText = evaluated;
            }
          }

          // ha.Xform is applied first, then xf takes the text through hidden-line space to the
          // page.
          note.Transform(xf * ha.Xform);
          var attribs = ha.Annotation.Attributes.Duplicate();
          attribs.LayerIndex = output_layer_index;
          // don't carry source objects group membership to the created annotations
          attribs.RemoveFromAllGroups();

          Guid TextId = m_doc.Objects.AddText(note, attribs);
          m_doc.Objects.Select(TextId);
        }
        else
        {
          // Only these four dimension kinds are output; any other non-text annotation is skipped.
          var linDim = ha.Annotation.DuplicateGeometry() as LinearDimension;
          var angDim = ha.Annotation.DuplicateGeometry() as AngularDimension;
          var radialDim = ha.Annotation.DuplicateGeometry() as RadialDimension;
          var ordinateDim = ha.Annotation.DuplicateGeometry() as OrdinateDimension;
          if (linDim != null)
          {
            // The text is read before the transform and written back after it, so the dimension
            // keeps the text it had in the model.
            var originalText = linDim.RichText;
            linDim.Transform(xf * ha.Xform);
            linDim.RichText = originalText;

            var attribs = ha.Annotation.Attributes.Duplicate();
            attribs.LayerIndex = output_layer_index;
            // don't carry source objects group membership to the created annotations
            attribs.RemoveFromAllGroups();
            Guid TextId = m_doc.Objects.AddLinearDimension(linDim, attribs);
            m_doc.Objects.Select(TextId);
          }
          else if (angDim != null)
          {
            var originalText = angDim.RichText;
            angDim.Transform(xf * ha.Xform);
            angDim.RichText = originalText;

            var attribs = ha.Annotation.Attributes.Duplicate();
            attribs.LayerIndex = output_layer_index;
            // don't carry source objects group membership to the created annotations
            attribs.RemoveFromAllGroups();
            Guid TextId = m_doc.Objects.AddAngularDimension(angDim, attribs);
            m_doc.Objects.Select(TextId);
          }
          else if (radialDim != null)
          {
            var originalText = radialDim.RichText;
            radialDim.Transform(xf * ha.Xform);
            radialDim.RichText = originalText;

            var attribs = ha.Annotation.Attributes.Duplicate();
            attribs.LayerIndex = output_layer_index;
            // don't carry source objects group membership to the created annotations
            attribs.RemoveFromAllGroups();
            Guid TextId = m_doc.Objects.AddRadialDimension(radialDim, attribs);
            m_doc.Objects.Select(TextId);
          }
          else if (ordinateDim != null)
          {
            var originalText = ordinateDim.RichText;
            ordinateDim.Transform(xf * ha.Xform);
            ordinateDim.RichText = originalText;

            var attribs = ha.Annotation.Attributes.Duplicate();
            attribs.LayerIndex = output_layer_index;
            // don't carry source objects group membership to the created annotations
            attribs.RemoveFromAllGroups();
            Guid TextId = m_doc.Objects.AddOrdinateDimension(ordinateDim, attribs);
            m_doc.Objects.Select(TextId);
          }

        }
      }

      if (dimensions_skipped > 0)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Annotations and dimensions are not included in perspective projections", 422));
      }

      // Output dot annotations
      if (dot is not null)
      {
        foreach (var hd in dot)
        {
          // Dots are output only for parallel projections, as in the bounding box.
          if (hd.Dot is null || !hld.Viewport.IsParallelProjection)
            continue;

            HiddenLineCurveOutputType curveType = HiddenLineCurveOutputType.Dot;
          int output_layer_index = layerTable.GetLayerIndex((int)hd.LayerIndex, curveType);

          var td = hd.Dot.DuplicateGeometry() as TextDot;
          if (td is not null)
          {
            var attribs = hd.Dot.Attributes.Duplicate();
            attribs.LayerIndex = output_layer_index;
            // don't carry source objects group membership to the created annotations
            attribs.RemoveFromAllGroups();
            // Dots are placed like annotations: their own transform, then xf.
            td.Transform(xf * hd.Xform);
            var id = m_doc.Objects.AddTextDot(td, attribs);
            if (id != Guid.Empty)
              m_doc.Objects.Select(id);
          }
        }
      }
    }

    /// <summary>
    /// Builds a parallel view looking down onto cplane that frames bbox: the camera sits 2d from
    /// the box centre along the plane normal, looking back, with near d and far 3d enclosing the
    /// sphere of radius d around the centre. Example: a diagonal of length 10 gives d = 5, the
    /// camera 10 from the centre, width -5 to 5, near 5 and far 15.
    /// </summary>
    public static ViewportInfo GetPlanView(Plane cplane, BoundingBox bbox)
    {
      Point3d center = bbox.Center;
      double d = bbox.Diagonal.Length / 2.0;

      center += 2.0 * d * cplane.Normal;
      var vp = new ViewportInfo();
      vp.ChangeToParallelProjection(false);
      vp.SetCameraLocation(center);
      vp.SetCameraDirection(-cplane.Normal);
      vp.SetCameraUp(cplane.YAxis);
      vp.SetFrustum(-d, d, -d, d, d, 3.0 * d);
      return vp;
    }

    public static Rhino.DocObjects.ViewportInfo GetPlanView(Rhino.Display.RhinoViewport other_view, Plane cplane, BoundingBox bbox)
    {
      // A null view falls back to the plain version; otherwise that view's settings are copied and
      // then the camera and frustum are replaced as above.
      if (other_view is null)
        return GetPlanView(cplane, bbox);
      Point3d center = bbox.Center;
      double d = bbox.Diagonal.Length / 2.0;

      center += 2.0 * d * cplane.Normal;
      var vp = new Rhino.DocObjects.ViewportInfo(other_view);
      vp.ChangeToParallelProjection(false);
      vp.SetCameraLocation(center);
      vp.SetCameraDirection(-cplane.Normal);
      vp.SetCameraUp(cplane.YAxis);
      vp.SetFrustum(-d, d, -d, d, d, 3.0 * d);
      return vp;
    }

    /// <summary>
    /// Builds a perspective view from a temporary viewport zoomed to bbox, with the target point
    /// set to the box centre.
    /// </summary>
    public static ViewportInfo GetPerspectiveView(BoundingBox bbox)
    {
      var vp = new Rhino.Display.RhinoViewport();
      vp.SetProjection(Rhino.Display.DefinedViewportProjection.Perspective, "myPers", true);
      vp.ZoomBoundingBox(bbox);
      var info = new ViewportInfo(vp);
      info.TargetPoint = bbox.Center;
      return info;
    }
  }
}
