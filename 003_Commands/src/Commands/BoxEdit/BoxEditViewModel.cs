/*
 * Tracks the selected objects of one Rhino document and their combined bounding box, shows that
 * box through twelve numeric field view models (size, scale and position per axis, plus rotation),
 * and turns the edited fields into a transform applied to those objects. Selection events from any
 * document are filtered by runtime serial number, then FindSelectedObjects rebuilds the object
 * list and box before UpdatePanelControls refills the fields. Apply keeps linked fields in step
 * when one changes, and m_updating is held during refills and linked updates so values set there
 * are not handled again by Apply. TransformObjects reads the fields against the box captured at
 * the last refill.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.BoxEdit;

/// <summary>
/// One per document: the selection's bounding box as size, scale, position and rotation fields, and
/// the transform that applies edited fields to the selected objects.
/// </summary>
class BoxEditViewModel : Rhino.UI.ViewModel
{
  /// <summary>
  /// Section key under which GetSetting and SaveSetting keep values in the document's string table.
  /// </summary>
  const string SettingsSection = "BoxEdit";
  readonly List<RhinoObject> m_objects = new List<RhinoObject>();
  /// <summary>
  /// Union of the selected objects' boxes: Unset until FindSelectedObjects runs and Empty, so
  /// invalid, when nothing is selected; both make the fields show zero sizes and an origin
  /// position.
  /// </summary>
  BoundingBox m_bbox = BoundingBox.Unset;
  /// <summary>
  /// True while fields are set from code, so Apply ignores the value changes those sets cause.
  /// </summary>
  bool m_updating;
  /// <summary>
  /// Keeps HookEvents and UnHookEvents from adding or removing the handlers twice in a row.
  /// </summary>
  bool m_hooked;

  bool m_size_lock, m_scale_lock, m_position_lock, m_rotation_lock;
  /// <summary>
  /// Pivot axis modes: 0 picks the box minimum, 2 the maximum, any other value the centre; each
  /// axis starts at 1, the centre.
  /// </summary>
  int m_uniform_constraint, m_pivot_mode, m_pivot_x = 1, m_pivot_y = 1, m_pivot_z = 1, m_cplane_mode;
  bool m_local_mode, m_show_bbox = true, m_copy_objects, m_select_copied_objects;
  bool m_enable_user_interface, m_enable_pivots = true, m_enable_local, m_enable_uniform_constraint;
  string m_selected_object_text = "";

  public BoxEditViewModel(uint documentRuntimeSerialNumber)
  {
    DocumentRuntimeSerialNumber = documentRuntimeSerialNumber;
    SizeXViewModel = new BoxEditNumericUpDownViewModel(this);
    SizeYViewModel = new BoxEditNumericUpDownViewModel(this);
    SizeZViewModel = new BoxEditNumericUpDownViewModel(this);
    ScaleXViewModel = new BoxEditNumericUpDownViewModel(this);
    ScaleYViewModel = new BoxEditNumericUpDownViewModel(this);
    ScaleZViewModel = new BoxEditNumericUpDownViewModel(this);
    PositionXViewModel = new BoxEditNumericUpDownViewModel(this);
    PositionYViewModel = new BoxEditNumericUpDownViewModel(this);
    PositionZViewModel = new BoxEditNumericUpDownViewModel(this);
    RotationXViewModel = new BoxEditNumericUpDownViewModel(this);
    RotationYViewModel = new BoxEditNumericUpDownViewModel(this);
    RotationZViewModel = new BoxEditNumericUpDownViewModel(this);
  }

  public uint DocumentRuntimeSerialNumber { get; }
  /// <summary>
  /// Looked up again on every access, so callers here guard it with null checks.
  /// </summary>
  public RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerialNumber);

  public BoxEditNumericUpDownViewModel SizeXViewModel { get; }
  public BoxEditNumericUpDownViewModel SizeYViewModel { get; }
  public BoxEditNumericUpDownViewModel SizeZViewModel { get; }
  public BoxEditNumericUpDownViewModel ScaleXViewModel { get; }
  public BoxEditNumericUpDownViewModel ScaleYViewModel { get; }
  public BoxEditNumericUpDownViewModel ScaleZViewModel { get; }
  public BoxEditNumericUpDownViewModel PositionXViewModel { get; }
  public BoxEditNumericUpDownViewModel PositionYViewModel { get; }
  public BoxEditNumericUpDownViewModel PositionZViewModel { get; }
  public BoxEditNumericUpDownViewModel RotationXViewModel { get; }
  public BoxEditNumericUpDownViewModel RotationYViewModel { get; }
  public BoxEditNumericUpDownViewModel RotationZViewModel { get; }

  /// <summary>
  /// A new array on each call; Apply finds the edited field with Array.IndexOf by reference, so
  /// indexes 0, 1 and 2 stand for X, Y and Z.
  /// </summary>
  BoxEditNumericUpDownViewModel[] Sizes => new[] { SizeXViewModel, SizeYViewModel, SizeZViewModel };
  BoxEditNumericUpDownViewModel[] Scales => new[] { ScaleXViewModel, ScaleYViewModel, ScaleZViewModel };
  BoxEditNumericUpDownViewModel[] Positions => new[] { PositionXViewModel, PositionYViewModel, PositionZViewModel };
  BoxEditNumericUpDownViewModel[] Rotations => new[] { RotationXViewModel, RotationYViewModel, RotationZViewModel };
  IEnumerable<BoxEditNumericUpDownViewModel> All => Sizes.Concat(Scales).Concat(Positions).Concat(Rotations);

  public double SizeIncrement { get; set; } = 1.0;
  public double ScaleIncrement { get; set; } = 0.1;
  public double PositionIncrement { get; set; } = 1.0;
  public double RotationIncrement { get; set; } = 5.0;

  /// <summary>
  /// With no document the units fall back to None and the precision to 3.
  /// </summary>
  public UnitSystem LengthUnits => Document?.ModelUnitSystem ?? UnitSystem.None;
  public DistanceDisplayMode DistanceDisplayMode => DistanceDisplayMode.Decimal;
  public int MaximumDecimalPlaces => Document?.ModelDistanceDisplayPrecision ?? 3;

  public bool AllowDraw { get; set; }
  public bool ApplyingBoxEditCommand { get; set; }

  /// <summary>
  /// Uniform constraint is enabled only while size lock is on, so a change here refreshes the
  /// enabled states.
  /// </summary>
  public bool SizeLock { get => m_size_lock; set { if (SetProperty(value, ref m_size_lock)) UpdateEnabledStates(); } }
  public bool ScaleLock { get => m_scale_lock; set => SetProperty(value, ref m_scale_lock); }
  public bool PositionLock { get => m_position_lock; set => SetProperty(value, ref m_position_lock); }
  public bool RotationLock { get => m_rotation_lock; set => SetProperty(value, ref m_rotation_lock); }
  public int UniformConstraint { get => m_uniform_constraint; set => SetProperty(value, ref m_uniform_constraint); }
  public int PivotMode { get => m_pivot_mode; set { if (SetProperty(value, ref m_pivot_mode)) UpdateEnabledStates(); } }
  /// <summary>
  /// A pivot change reruns UpdateControls, which refills every field, so pending edits are dropped
  /// and the position fields show the new pivot.
  /// </summary>
  public int PivotX { get => m_pivot_x; set { if (SetProperty(value, ref m_pivot_x)) UpdateControls(); } }
  public int PivotY { get => m_pivot_y; set { if (SetProperty(value, ref m_pivot_y)) UpdateControls(); } }
  public int PivotZ { get => m_pivot_z; set { if (SetProperty(value, ref m_pivot_z)) UpdateControls(); } }
  public int CPlaneMode { get => m_cplane_mode; set => SetProperty(value, ref m_cplane_mode); }
  public bool LocalMode { get => m_local_mode; set => SetProperty(value, ref m_local_mode); }
  public bool ShowBbox { get => m_show_bbox; set => SetProperty(value, ref m_show_bbox); }
  public bool CopyObjects { get => m_copy_objects; set => SetProperty(value, ref m_copy_objects); }
  public bool SelectCopiedObjects { get => m_select_copied_objects; set => SetProperty(value, ref m_select_copied_objects); }
  public bool EnableUserInterface { get => m_enable_user_interface; set => SetProperty(value, ref m_enable_user_interface); }
  public bool EnablePivots { get => m_enable_pivots; set => SetProperty(value, ref m_enable_pivots); }
  public bool EnableLocal { get => m_enable_local; set => SetProperty(value, ref m_enable_local); }
  public bool EnableUniformConstraint { get => m_enable_uniform_constraint; set => SetProperty(value, ref m_enable_uniform_constraint); }
  public string SelectedObjectText { get => m_selected_object_text; set => SetProperty(value, ref m_selected_object_text); }

  public int ObjectCount() => m_objects.Count;

  /// <summary>
  /// No document, a missing entry or text that is not a boolean all give defaultValue.
  /// </summary>
  public bool GetSetting(string name, bool defaultValue)
  {
    var s = Document?.Strings.GetValue(SettingsSection, name);
    return bool.TryParse(s, out var b) ? b : defaultValue;
  }

  /// <summary>
  /// bool.ToString writes "True" or "False", which bool.TryParse in GetSetting reads back.
  /// </summary>
  public void SaveSetting(string name, bool value) => Document?.Strings.SetString(SettingsSection, name, value.ToString());

  public void HookEvents()
  {
    if (m_hooked) return;
    m_hooked = true;
    RhinoDoc.SelectObjects += OnSelectionChanged;
    RhinoDoc.DeselectObjects += OnSelectionChanged;
    RhinoDoc.DeselectAllObjects += OnSelectionChanged;
  }

  public void UnHookEvents()
  {
    if (!m_hooked) return;
    m_hooked = false;
    RhinoDoc.SelectObjects -= OnSelectionChanged;
    RhinoDoc.DeselectObjects -= OnSelectionChanged;
    RhinoDoc.DeselectAllObjects -= OnSelectionChanged;
  }

  void OnSelectionChanged(object sender, EventArgs e)
  {
    // The document comes from the event args when they are RhinoObjectSelectionEventArgs,
    // otherwise from the sender.
    var doc = (e as RhinoObjectSelectionEventArgs)?.Document ?? sender as RhinoDoc;
    // Events raised while this view model applies its own transform, or by another document, are
    // ignored so the fields are not refilled midway.
    if (ApplyingBoxEditCommand || doc == null || doc.RuntimeSerialNumber != DocumentRuntimeSerialNumber)
      return;
    FindSelectedObjects();
    EnableUserInterface = ObjectCount() > 0;
    UpdatePanelControls(false);
    UpdateEnabledStates();
  }

  public void FindSelectedObjects()
  {
    m_objects.Clear();
    var doc = Document;
    if (doc != null)
      m_objects.AddRange(doc.Objects.GetSelectedObjects(false, false));
    // Starting from Empty lets the first Union take the first object's box; with no objects the
    // box stays invalid.
    m_bbox = BoundingBox.Empty;
    foreach (var obj in m_objects)
      m_bbox.Union(obj.Geometry.GetBoundingBox(true));
    var n = m_objects.Count;
    SelectedObjectText = n == 1 ? "1 object selected" : $"{n} objects selected";
  }

  public void UpdateControls()
  {
    UpdatePanelControls(false);
    UpdateEnabledStates();
  }

  public void UpdateEnabledStates()
  {
    // Per-axis pivots only matter in pivot mode 0, and local mode only differs from
    // whole-selection mode with more than one object.
    EnablePivots = PivotMode == 0;
    EnableLocal = ObjectCount() > 1;
    EnableUniformConstraint = SizeLock;
  }

  Point3d Pivot(BoundingBox box)
  {
    // Example: with X from 2 to 6, PivotX 0 gives 2, 2 gives 6 and 1 gives 4.
    double at(int mode, double min, double max) => mode == 0 ? min : mode == 2 ? max : 0.5 * (min + max);
    return new Point3d(at(PivotX, box.Min.X, box.Max.X), at(PivotY, box.Min.Y, box.Max.Y), at(PivotZ, box.Min.Z, box.Max.Z));
  }

  /// <summary>Fills the fields from the selection's bounding box: they show the box as it is, unscaled and unrotated.</summary>
  public void UpdatePanelControls(bool afterApply)
  {
    // After a transform the selection and box are rebuilt so the fields show the objects where
    // they now are.
    if (afterApply)
      FindSelectedObjects();
    m_updating = true;
    try
    {
      foreach (var vm in All)
        vm.ClearKeyedInText();
      var has = m_objects.Count > 0 && m_bbox.IsValid;
      var d = has ? m_bbox.Diagonal : Vector3d.Zero;
      var p = has ? Pivot(m_bbox) : Point3d.Origin;
      for (int i = 0; i < 3; i++)
      {
        Sizes[i].Set(d[i]);
        // Scale 1 and rotation 0 make FieldTransform leave the objects unscaled and unrotated
        // until those fields are edited.
        Scales[i].Set(1.0);
        Positions[i].Set(p[i]);
        Rotations[i].Set(0.0);
      }
    }
    finally { m_updating = false; }
  }

  /// <summary>
  /// Does the same clearing as UpdatePanelControls without resetting any values.
  /// </summary>
  public void CommitPendingKeyedInText()
  {
    foreach (var vm in All)
      vm.ClearKeyedInText();
  }

  /// <summary>
  /// A field's value changed: the fields tied to it follow (size and scale of the same axis, and all
  /// three axes of a locked row).
  /// </summary>
  public void Apply(object sender, PropertyChangedEventArgs e)
  {
    // Only Value changes of field view models are handled, and none raised during refills or
    // linked updates.
    if (m_updating || e.PropertyName != "Value" || !(sender is BoxEditNumericUpDownViewModel vm))
      return;
    m_updating = true;
    try
    {
      var d = m_bbox.IsValid ? m_bbox.Diagonal : Vector3d.Zero;
      int i;
      if ((i = Array.IndexOf(Sizes, vm)) >= 0)
      {
        // Example: box 4 by 2 by 1 with X size typed as 8 gives f = 2; with size lock the Y and Z
        // sizes become 4 and 2 and all three scales 2. A zero-length axis gives scale 1.
        var f = d[i] > 0.0 ? vm.Value / d[i] : 1.0;
        for (int j = 0; j < 3; j++)
          if (j == i || SizeLock)
          {
            if (j != i) Sizes[j].Set(d[j] * f);
            Scales[j].Set(f);
          }
      }
      else if ((i = Array.IndexOf(Scales, vm)) >= 0)
      {
        for (int j = 0; j < 3; j++)
          if (j == i || ScaleLock)
          {
            if (j != i) Scales[j].Set(vm.Value);
            // Sizes follow as box length times scale: scale 0.5 on an axis 4 long shows 2.
            Sizes[j].Set(d[j] * vm.Value);
          }
      }
      else if ((i = Array.IndexOf(Positions, vm)) >= 0 && PositionLock)
      {
        // With position lock all three shift by the same delta from the pivot: pivot (1,2,3) and X
        // typed as 5 give delta 4, so Y and Z become 6 and 7.
        var p = Pivot(m_bbox);
        var delta = vm.Value - p[i];
        for (int j = 0; j < 3; j++)
          if (j != i) Positions[j].Set(p[j] + delta);
      }
      else if ((i = Array.IndexOf(Rotations, vm)) >= 0 && RotationLock)
      {
        // With rotation lock the other two axes take the same angle.
        for (int j = 0; j < 3; j++)
          if (j != i) Rotations[j].Set(vm.Value);
      }
    }
    finally { m_updating = false; }
  }

  Transform FieldTransform(BoundingBox box, Vector3d move)
  {
    var pivot = Pivot(box);
    var plane = Plane.WorldXY;
    plane.Origin = pivot;
    var scale = Transform.Scale(plane, ScaleXViewModel.Value, ScaleYViewModel.Value, ScaleZViewModel.Value);
    // Transforms multiply right to left, so points are scaled about the pivot, then turned about
    // X, then Y, then Z through the pivot, then moved.
    var rotate = Transform.Rotation(RhinoMath.ToRadians(RotationZViewModel.Value), Vector3d.ZAxis, pivot)
      * Transform.Rotation(RhinoMath.ToRadians(RotationYViewModel.Value), Vector3d.YAxis, pivot)
      * Transform.Rotation(RhinoMath.ToRadians(RotationXViewModel.Value), Vector3d.XAxis, pivot);
    return Transform.Translation(move) * rotate * scale;
  }

  /// <summary>Scales, rotates and moves the selected objects as the fields say; copies them when asked.</summary>
  public bool TransformObjects(bool copy, bool selectCopies)
  {
    var doc = Document;
    if (doc == null || m_objects.Count == 0 || !m_bbox.IsValid)
      return false;
    var pivot = Pivot(m_bbox);
    // The move runs from the pivot to the position fields, so untouched position fields give no
    // move.
    var move = new Vector3d(PositionXViewModel.Value - pivot.X, PositionYViewModel.Value - pivot.Y, PositionZViewModel.Value - pivot.Z);
    var all = FieldTransform(m_bbox, move);
    var results = new List<Guid>();
    foreach (var obj in m_objects)
    {
      // In local mode each object scales and rotates about the pivot of its own box, but all share
      // the move worked out from the whole selection's pivot.
      var xform = LocalMode ? FieldTransform(obj.Geometry.GetBoundingBox(true), move) : all;
      // When not copying the original is deleted; the returned id is the new object's, or
      // Guid.Empty on failure, which is left out of the results.
      var id = doc.Objects.Transform(obj.Id, xform, !copy);
      if (id != Guid.Empty)
        results.Add(id);
    }
    // The copies replace the current selection only when both copying and selecting copies are
    // asked for.
    if (copy && selectCopies)
    {
      doc.Objects.UnselectAll();
      foreach (var id in results)
        doc.Objects.Select(id, true);
    }
    doc.Views.Redraw();
    // False when no object was transformed.
    return results.Count > 0;
  }
}
