/*
 * Lets the user pick a curve or edge as the array's drive path, optionally growing a single picked
 * edge into a chain, then installs that path on the view model and rebuilds the interactive grips.
 * PickCurve runs the prompt and hands the pick to BuildDrive, whose DriveReference goes to
 * ApplyDrivePath, which resolves it to a curve, resets start and end to the full domain and calls
 * CreateGrips. CreateGrips decides which size grips exist from the scale mode, the source
 * bounding-box extents computed by UpdateSourceGeometryMetrics and the mid and end size flags. It
 * then adds offset, rotation, spacing, roll and pitch grips placed from GripTransforms.
 * GetOrientationNormal returns a unit normal at a point from the orientation geometry, falling
 * back to world Z.
 */
#pragma warning disable CS0168

using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;

namespace Commands.Commands.ArrayCurveAdvanced
{
  public partial class ArrayCurveAdvancedViewModel : ViewModel
  {
    /// <summary>
    /// Chaining only applies when auto-chain is on and the pick yielded exactly one component;
    /// multi-component picks and non-chained picks pass through unchanged.
    /// </summary>
    public static DriveReference BuildDrive(ObjRef objRef, bool autoChain, RhinoDoc doc)
    {
      DriveReference single = DriveReference.FromObjRef(objRef);
      if (!autoChain || single.Components.Length != 1)
        return single;
      // If the picked object or its geometry cannot be obtained there is nothing to walk, so the
      // single reference is returned.
      GeometryBase geo = objRef.Object()?.Geometry;
      if (geo == null)
        return single;
      // Uses the document's angle tolerance, or 1 degree (about 0.01745 radians) when no document
      // is given.
      double angTol = doc?.ModelAngleToleranceRadians ?? RhinoMath.ToRadians(1.0);
      ComponentIndex[] chain = EdgeChainWalker.Walk(geo, single.Components[0], angTol);
      // A chain of zero or one component means the walk added nothing beyond the seed, so the
      // original reference is kept rather than a rebuilt one.
      if (chain.Length <= 1)
        return single;
      return new DriveReference(single.Id, chain);
    }

    public void PickCurve()
    {
      // Prompt accepts curves or edges as configured by ConfigureDrivePathPick, with group
      // selection turned off so only the clicked item is taken.
      GetObject g_curve = new GetObject();
      g_curve.SetCommandPrompt(Localization.LocalizeString("Select a curve or edge to array objects along", 3395));
      ConfigureDrivePathPick(g_curve);
      g_curve.GroupSelect = false;

      OptionToggle chainToggle = AddAutoChainToggle(g_curve);

      // Clicking an option such as the auto-chain toggle returns GetResult.Option; looping
      // re-prompts so toggling does not end the pick, while any other result ends the loop.
      while (true)
      {
        GetResult res = g_curve.Get();

        if (res == GetResult.Option)
          continue;

        break;
      }

      // The toggle state is stored before the result is checked, so a changed auto-chain choice is
      // kept even when the pick is cancelled.
      s_auto_chain = chainToggle.CurrentValue;
      g_curve.SetCommandPrompt(string.Empty);
      g_curve.EnableUnselectObjectsOnExit(true);
      // On cancel or failure the method returns without touching the current drive path.
      if (g_curve.CommandResult() != Result.Success) return;
      ObjRef objRef = g_curve.Object(0);
      ApplyDrivePath(BuildDrive(objRef, s_auto_chain, Document));
    }

    /// <summary>
    /// Apply (or replace) the drive path. Resolves the curve from the
    /// document, sets <see cref="TargetCurve"/> for the engine, and
    /// rebuilds the grips.
    /// </summary>
    public void ApplyDrivePath(DriveReference drive, bool resetOrientation = true)
    {
      Curve curve = drive.ResolveCurve(Document);
      // A reference that no longer resolves to a curve leaves all existing state, grips included,
      // unchanged.
      if (curve == null)
        return;
      // Replacing the path normally drops the orientation geometry and resets the orientation
      // choice; callers pass false to keep them.
      if (resetOrientation)
      {
        m_orientation_geometry = null;
        OrientationSelectedIndex = 0;
      }
      // The source object's own grips are switched off before this view model's grips are added
      // for the same curve.
      RhinoObject srcObj = Document.Objects.FindId(drive.Id);
      if (srcObj != null)
        srcObj.GripsOn = false;
      CurveId = drive.Id;
      CurveComponents = drive.Components;
      TargetCurve = curve;
      // Start and end span the whole domain, e.g. a curve with domain [0, 10] gets StartLocation 0
      // and EndLocation 10.
      StartLocation = TargetCurve.Domain.Min;
      EndLocation = TargetCurve.Domain.Max;
      // Must run after TargetCurve, StartLocation and EndLocation are set, because the start and
      // end grips read those values through their getters.
      CreateGrips();
      if (!Conduit.Enabled)
        Conduit.Enabled = true;
      Document.Objects.UnselectAll();
      Document.Views.Redraw();
      OnParametersChanged();
    }

    /// <summary>
    /// Rebuilds the viewport grips for the current curve and source; size grips that already exist
    /// are reused and only repositioned, while start, end, offset, rotation, spacing, roll and
    /// pitch grips are constructed anew on each call.
    /// </summary>
    void CreateGrips()
    {
      ClearGrips();
      RefreshPaletteIfNeeded();

      if (TargetCurve != null)
      {
        // Start and end grips are created whenever a curve is set, even when no source objects or
        // block are chosen yet.
        m_start_grip = new ArrayCurveAdvancedViewModel.PointGrip(
          this,
          System.Drawing.Color.Green,
          () => StartLocation,
          v => StartLocation = v);
        Document.ViewUserInterface.Add(m_start_grip, ArrayCurveAdvancedCommand.Instance.Id);

        m_end_grip = new ArrayCurveAdvancedViewModel.PointGrip(
          this,
          System.Drawing.Color.Red,
          () => EndLocation,
          v => EndLocation = v);
        Document.ViewUserInterface.Add(m_end_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }

      // With no source objects in mode 0, or no block in mode 1, only the start and end grips are
      // built and the method returns before any size or transform grips.
      if (ModeSelectedIndex == 0 && (m_selected_rhino_objects == null || !m_selected_rhino_objects.Any()))
        return;
      if (ModeSelectedIndex == 1 && SelectedBlockId == Guid.Empty)
        return;

      System.Drawing.Color color_y = m_palette.VAxisColor;
      System.Drawing.Color color_x = m_palette.UAxisColor;
      System.Drawing.Color color_z = m_palette.WAxisColor;
      const double tiny = RhinoMath.ZeroTolerance;
      const double minEps = 0.001;
      // RhinoMath.ZeroTolerance is far below 0.001, so safeEps is 0.001: an extent of 0.0005
      // counts as flat and gets no size grip on that axis.
      double safeEps = Math.Max(tiny, minEps);
      bool hasBoxX = m_box_x > safeEps;
      bool hasBoxY = m_box_y > safeEps;
      bool hasBoxZ = m_box_z > safeEps;
      // Null Parameters counts as nonuniform, so per-axis grips are used.
      bool uniform = Parameters != null && Parameters.ScaleMode == ArrayCurveScaleMode.Uniform;
      bool nonuniform = !uniform;

      // Nonuniform scaling keeps one start grip per axis with real extent and drops the shared
      // corner grip; an axis that became flat has its grip removed.
      if (nonuniform)
      {
        if (hasBoxY)
        {
          if (m_start_size_grip == null)
          {
            m_start_size_grip = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
              this,
              false,
              color_y,
              () => YStartSize,
              v => YStartSize = v,
              () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity,
              ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.PlusY);
            Document.ViewUserInterface.Add(m_start_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip.UpdateGripLocation();
        }
        else if (m_start_size_grip != null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip);
          m_start_size_grip = null;
        }

        if (hasBoxX)
        {
          if (m_start_size_grip_xneg == null)
          {
            m_start_size_grip_xneg = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
              this,
              false,
              color_x,
              () => XStartSize,
              v => XStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity,
              ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.MinusX);
            Document.ViewUserInterface.Add(m_start_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_xneg.UpdateGripLocation();
        }
        else if (m_start_size_grip_xneg != null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_xneg);
          m_start_size_grip_xneg = null;
        }

        if (hasBoxZ)
        {
          if (m_start_size_grip_zpos == null)
          {
            m_start_size_grip_zpos = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
              this,
              false,
              color_z,
              () => ZStartSize,
              v => ZStartSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
              () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity,
              ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.PlusZ);
            Document.ViewUserInterface.Add(m_start_size_grip_zpos, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_zpos.UpdateGripLocation();
        }
        else if (m_start_size_grip_zpos != null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_zpos);
          m_start_size_grip_zpos = null;
        }

        if (m_start_size_grip_corner != null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_corner);
          m_start_size_grip_corner = null;
        }
      }
      else
      {
        // Uniform scaling replaces the per-axis grips with a single corner grip, so those are
        // removed first.
        if (m_start_size_grip != null) { Document.ViewUserInterface.Remove(m_start_size_grip); m_start_size_grip = null; }
        if (m_start_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_start_size_grip_xneg); m_start_size_grip_xneg = null; }
        if (m_start_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_start_size_grip_zpos); m_start_size_grip_zpos = null; }

        // The corner grip appears if any axis has extent and drives only YStartSize.
        if (hasBoxX || hasBoxY || hasBoxZ)
        {
          if (m_start_size_grip_corner == null)
          {
            m_start_size_grip_corner = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
              this,
              false,
              color_z,
              () => YStartSize,
              v =>
              {
                YStartSize = v;
              },
              () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity,
              ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.Corner);
            Document.ViewUserInterface.Add(m_start_size_grip_corner, ArrayCurveAdvancedCommand.Instance.Id);
          }
          m_start_size_grip_corner.UpdateGripLocation();
        }
        else if (m_start_size_grip_corner != null)
        {
          Document.ViewUserInterface.Remove(m_start_size_grip_corner);
          m_start_size_grip_corner = null;
        }
      }

      // The Y mid grip follows YUseMidSize in both modes; X and Z mid grips appear only in
      // nonuniform mode.
      bool showMidY = YUseMidSize;
      bool showMidX = (!uniform) && XUseMidSize;
      bool showMidZ = (!uniform) && ZUseMidSize;

      // Mid grips whose flag is off are removed before the shown ones are created or repositioned.
      if (!showMidY && m_mid_size_grip != null) { Document.ViewUserInterface.Remove(m_mid_size_grip); m_mid_size_grip = null; }
      if (!showMidX && m_mid_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_xneg); m_mid_size_grip_xneg = null; }
      if (!showMidZ && m_mid_size_grip_zneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_zneg); m_mid_size_grip_zneg = null; }

      if (showMidY)
      {
        if (m_mid_size_grip == null)
        {
          m_mid_size_grip = new ArrayCurveAdvancedViewModel.MidSizeGrip(
            this,
            m_palette.VAxisColor,
            () => YMidSize,
            v => YMidSize = v,
            () =>
            {
              // Mid grips sit at the mid placement transform when it is valid and otherwise fall
              // back to the mid-span transform.
              var placement = GetMidPlacementTransform();
              return placement.IsValid ? placement : GetMidSpanTransform();
            },
            ArrayCurveAdvancedViewModel.MidSizeGrip.AxisDirection.PlusY);
          Document.ViewUserInterface.Add(m_mid_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip.UpdateGripLocation();
      }

      if (showMidX)
      {
        if (m_mid_size_grip_xneg == null)
        {
          m_mid_size_grip_xneg = new ArrayCurveAdvancedViewModel.MidSizeGrip(
            this,
            m_palette.UAxisColor,
            () => XMidSize,
            v => XMidSize = v,
            () =>
            {
              var placement = GetMidPlacementTransform();
              return placement.IsValid ? placement : GetMidSpanTransform();
            },
            ArrayCurveAdvancedViewModel.MidSizeGrip.AxisDirection.MinusX);
          Document.ViewUserInterface.Add(m_mid_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip_xneg.UpdateGripLocation();
      }

      if (showMidZ)
      {
        if (m_mid_size_grip_zneg == null)
        {
          m_mid_size_grip_zneg = new ArrayCurveAdvancedViewModel.MidSizeGrip(
            this,
            m_palette.WAxisColor,
            () => ZMidSize,
            v => ZMidSize = v,
            () =>
            {
              var placement = GetMidPlacementTransform();
              return placement.IsValid ? placement : GetMidSpanTransform();
            },
            ArrayCurveAdvancedViewModel.MidSizeGrip.AxisDirection.PlusZ);
          Document.ViewUserInterface.Add(m_mid_size_grip_zneg, ArrayCurveAdvancedCommand.Instance.Id);
        }
        m_mid_size_grip_zneg.UpdateGripLocation();
      }

      // End grips mirror the start logic but pass true and take the last GripTransforms entry
      // instead of the first.
      if (YUseEndSize)
      {
        if (nonuniform)
        {
          if (hasBoxY)
          {
            if (m_end_size_grip == null)
            {
              m_end_size_grip = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
                this,
                true,
                color_y,
                () => YEndSize,
                v => YEndSize = v,
                () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[GripTransforms.Count - 1] : Transform.Identity,
                ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.PlusY);
              Document.ViewUserInterface.Add(m_end_size_grip, ArrayCurveAdvancedCommand.Instance.Id);
            }
            m_end_size_grip.UpdateGripLocation();
          }
          else if (m_end_size_grip != null)
          {
            Document.ViewUserInterface.Remove(m_end_size_grip);
            m_end_size_grip = null;
          }

          if (hasBoxX)
          {
            if (m_end_size_grip_xneg == null)
            {
              m_end_size_grip_xneg = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
                this,
                true,
                color_x,
                () => XEndSize,
                v => XEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
                () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[GripTransforms.Count - 1] : Transform.Identity,
                ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.MinusX);
              Document.ViewUserInterface.Add(m_end_size_grip_xneg, ArrayCurveAdvancedCommand.Instance.Id);
            }
            m_end_size_grip_xneg.UpdateGripLocation();
          }
          else if (m_end_size_grip_xneg != null)
          {
            Document.ViewUserInterface.Remove(m_end_size_grip_xneg);
            m_end_size_grip_xneg = null;
          }

          if (hasBoxZ)
          {
            if (m_end_size_grip_zpos == null)
            {
              m_end_size_grip_zpos = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
                this,
                true,
                color_z,
                () => ZEndSize,
                v => ZEndSize = Math.Abs(v - m_min_value) <= RhinoMath.ZeroTolerance ? 1.0 : v,
                () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[GripTransforms.Count - 1] : Transform.Identity,
                ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.PlusZ);
              Document.ViewUserInterface.Add(m_end_size_grip_zpos, ArrayCurveAdvancedCommand.Instance.Id);
            }
            m_end_size_grip_zpos.UpdateGripLocation();
          }
          else if (m_end_size_grip_zpos != null)
          {
            Document.ViewUserInterface.Remove(m_end_size_grip_zpos);
            m_end_size_grip_zpos = null;
          }

          if (m_end_size_grip_corner != null)
          {
            Document.ViewUserInterface.Remove(m_end_size_grip_corner);
            m_end_size_grip_corner = null;
          }
        }
        else
        {
          if (m_end_size_grip != null) { Document.ViewUserInterface.Remove(m_end_size_grip); m_end_size_grip = null; }
          if (m_end_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_end_size_grip_xneg); m_end_size_grip_xneg = null; }
          if (m_end_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_end_size_grip_zpos); m_end_size_grip_zpos = null; }

          if (hasBoxX || hasBoxY || hasBoxZ)
          {
            if (m_end_size_grip_corner == null)
            {
              m_end_size_grip_corner = new ArrayCurveAdvancedViewModel.AxisSizeGrip(
                this,
                true,
                color_z,
                () => YEndSize,
                v =>
                {
                  YEndSize = v;
                },
                () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[GripTransforms.Count - 1] : Transform.Identity,
                ArrayCurveAdvancedViewModel.AxisSizeGrip.AxisDirection.Corner);
              Document.ViewUserInterface.Add(m_end_size_grip_corner, ArrayCurveAdvancedCommand.Instance.Id);
            }
            m_end_size_grip_corner.UpdateGripLocation();
          }
          else if (m_end_size_grip_corner != null)
          {
            Document.ViewUserInterface.Remove(m_end_size_grip_corner);
            m_end_size_grip_corner = null;
          }
        }
      }
      else
      {
        if (m_end_size_grip != null) { Document.ViewUserInterface.Remove(m_end_size_grip); m_end_size_grip = null; }
        if (m_end_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_end_size_grip_xneg); m_end_size_grip_xneg = null; }
        if (m_end_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_end_size_grip_zpos); m_end_size_grip_zpos = null; }
        if (m_end_size_grip_corner != null) { Document.ViewUserInterface.Remove(m_end_size_grip_corner); m_end_size_grip_corner = null; }
      }


      // The offset, rotation, roll and pitch grips are placed from the first grip transform, or
      // identity when none exist yet.
      m_n_offset_grip = new ArrayCurveAdvancedViewModel.VerticalOffsetGrip(
        this,
        m_palette.WAxisColor,
        () => OffsetN,
        v => OffsetN = v,
        () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity);
      Document.ViewUserInterface.Add(m_n_offset_grip, ArrayCurveAdvancedCommand.Instance.Id);

      m_rotation_grip = new ArrayCurveAdvancedViewModel.RotationGrip(
        this,
        m_palette.WAxisColor,
        () => RotationDegrees,
        v => RotationDegrees = v,
        () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity);
      Document.ViewUserInterface.Add(m_rotation_grip, ArrayCurveAdvancedCommand.Instance.Id);

      // The spacing grip is only added while spacing control is enabled.
      if (SpacingControlEnabled)
      {
        m_spacing_grip = new ArrayCurveAdvancedViewModel.SpacingGrip(
          this,
          System.Drawing.Color.Gold,
          () => Spacing,
          v => Spacing = v,
          () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity);
        Document.ViewUserInterface.Add(m_spacing_grip, ArrayCurveAdvancedCommand.Instance.Id);
      }

      m_roll_grip = new ArrayCurveAdvancedViewModel.RollGrip(
        this,
        m_palette.UAxisColor,
        () => RollDegrees,
        v => RollDegrees = v,
        () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity);
      Document.ViewUserInterface.Add(m_roll_grip, ArrayCurveAdvancedCommand.Instance.Id);

      m_pitch_grip = new ArrayCurveAdvancedViewModel.PitchGrip(
        this,
        m_palette.VAxisColor,
        () => PitchDegrees,
        v => PitchDegrees = v,
        () => GripTransforms != null && GripTransforms.Count > 0 ? GripTransforms[0] : Transform.Identity);
      Document.ViewUserInterface.Add(m_pitch_grip, ArrayCurveAdvancedCommand.Instance.Id);

      // Notify any panel bindings to CurveDomainMax / CurveLength that
      // the rebuilt grips reflect a new curve.
      RaisePropertyChanged(nameof(CurveLength));
      RaisePropertyChanged(nameof(CurveDomainMax));

    }

    /// <summary>
    /// Returns the bounding-box center cached by UpdateSourceGeometryMetrics; it stays at the
    /// origin until that method finds valid geometry.
    /// </summary>
    Point3d ComputeObjectPivot()
    {
      return m_selected_object_bounding_box_center;
    }

    /// <summary>
    /// Resets the conduit box, center and XY width first so that any early return leaves these
    /// defaults rather than values from a previous source.
    /// </summary>
    void UpdateSourceGeometryMetrics()
    {
      Conduit.ObjectBoundingBox = BoundingBox.Unset;
      m_selected_object_bounding_box_center = Point3d.Origin;
      m_width_xy = 1.0;
      BoundingBox bbox = BoundingBox.Empty;

      // In block mode the box is the union of the definition's child geometry; otherwise it is the
      // union over the selected objects, skipping null entries and null geometry.
      if (IsBlockMode && m_selected_block_id != Guid.Empty)
      {
        InstanceDefinition idef = Document.InstanceDefinitions.FindId(m_selected_block_id);
        // A block id that no longer resolves to a definition leaves the defaults in place.
        if (idef == null)
          return;

        var childObjects = idef.GetObjects();
        foreach (var childObj in childObjects)
        {
          if (childObj.Geometry == null)
            continue;
          bbox.Union(childObj.Geometry.GetBoundingBox(true));
        }
      }
      else if (m_selected_rhino_objects != null && m_selected_rhino_objects.Length > 0)
      {
        foreach (var obj in m_selected_rhino_objects)
        {
          if (obj?.Geometry == null)
            continue;
          bbox.Union(obj.Geometry.GetBoundingBox(true));
        }
      }

      // An empty union, meaning no geometry was found, leaves the conduit box unset.
      if (!bbox.IsValid)
        return;

      Conduit.ObjectBoundingBox = bbox;
      m_selected_object_bounding_box_center = bbox.Center;

      if (!bbox.Center.IsValid)
        return;

      double width = Math.Abs(bbox.Max.X - bbox.Min.X);
      double height = Math.Abs(bbox.Max.Y - bbox.Min.Y);
      double depth = Math.Abs(bbox.Max.Z - bbox.Min.Z);
      // Extents below ZeroTolerance are stored as 0, so flat geometry reads as having no extent on
      // that axis and gets no size grip.
      m_box_x = width < RhinoMath.ZeroTolerance ? 0.0 : width;
      m_box_y = height < RhinoMath.ZeroTolerance ? 0.0 : height;
      m_box_z = depth < RhinoMath.ZeroTolerance ? 0.0 : depth;

      // XY width is the larger planar extent, e.g. a 4 by 2 by 3 box gives 4; geometry flat in
      // both X and Y falls back to 1.0 so later use has a nonzero width.
      m_width_xy = Math.Max(m_box_x, m_box_y);
      if (m_width_xy < RhinoMath.ZeroTolerance)
        m_width_xy = 1.0;
    }

    /// <summary>
    /// World Z is returned when no orientation object is in effect, no document exists, or its
    /// geometry has not been cached.
    /// </summary>
    public Vector3d GetOrientationNormal(Point3d pt)
    {
      if (EffectiveOrientationObjectId == Guid.Empty || Document == null)
        return Vector3d.ZAxis;

      var geo = m_orientation_geometry;
      if (geo == null)
        return Vector3d.ZAxis;

      Vector3d result;
      switch (geo)
      {
        // Surfaces use the normal at the closest uv parameters to the point.
        case Surface surface:
          surface.ClosestPoint(pt, out double u, out double v);
          result = surface.NormalAt(u, v);
          break;

        case Brep brep:
          // Breps and meshes report the normal at the closest point, with no distance limit.
          brep.ClosestPoint(pt, out Point3d brepClosest, out ComponentIndex ci, out double s, out double t,
            double.MaxValue, out Vector3d brepNormal);
          result = brepNormal;
          break;

        case Mesh mesh:
          mesh.ClosestPoint(pt, out Point3d meshClosest, out Vector3d meshNormal, double.MaxValue);
          result = meshNormal;
          break;

        // For curves the normal is the direction from the closest curve point out to the query
        // point, e.g. point (0,0,5) over curve point (0,0,0) gives (0,0,1).
        case Curve curve:
          double curveT;
          if (curve.ClosestPoint(pt, out curveT))
          {
            var curvePt = curve.PointAt(curveT);
            result = pt - curvePt;
            // A zero vector means the point lies on the curve; then a planar curve's plane normal
            // is used, else the perpendicular frame's Y axis, else world Z.
            if (!result.Unitize())
            {
              if (curve.TryGetPlane(out Plane planarPlane))
                result = planarPlane.Normal;
              else if (curve.PerpendicularFrameAt(curveT, out Plane frame))
              {
                result = frame.YAxis;
                if (!result.Unitize())
                  result = Vector3d.ZAxis;
              }
              else
                result = Vector3d.ZAxis;
            }
          }
          else
          {
            // If no closest point is found, a planar curve's plane normal is used, otherwise world
            // Z.
            if (curve.TryGetPlane(out Plane curvePlane))
              result = curvePlane.Normal;
            else
              result = Vector3d.ZAxis;
          }
          break;

        case Point gizmoPoint:
          // A point object yields the radial direction from it to the query point, or world Z when
          // the two coincide.
          result = pt - gizmoPoint.Location;
          if (!result.Unitize())
            result = Vector3d.ZAxis;
          break;

        default:
          result = Vector3d.ZAxis;
          break;
      }

      // Unitizes the result of whichever branch ran, so callers receive a unit-length normal
      // whenever it is nonzero.
      result.Unitize();
      return result;
    }

  }
}
#pragma warning restore CS0168
