/*
 * Holds the draft angle analysis options shared by the whole application through one lazily
 * created instance, and mirrors most of them straight into DraftAngleAnalysisSettings rather than
 * keeping its own copy. The angle range, the isocurve flag and the up direction read and write
 * those settings, raise change notifications and trigger redraws. The projection list and the
 * selected index drive SetViewProjectionClick, which turns the chosen entry into a direction
 * through one of the GetDirectionFrom helpers and stores it as the up direction. Interactive picks
 * switch off the draft analysis display on the analysed objects while the user picks, and switch
 * it back on afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using static Rhino.UI.Localization;

namespace Commands.UI.DraftAngleAnalysis
{
  public class DraftAngleAnalysisStaticViewModel : ViewModel
  {
    static DraftAngleAnalysisStaticViewModel g_instance;
    /// <summary>
    /// Created on first access and reused from then on.
    /// </summary>
    public static DraftAngleAnalysisStaticViewModel Instance => g_instance ?? (g_instance = new DraftAngleAnalysisStaticViewModel());

    private DraftAngleAnalysisStaticViewModel()
    {
    }

    /// <summary>
    /// The fixed entries of ViewProjectionsOptionList by index; UserEdit is a direction typed in,
    /// which has no entry.
    /// </summary>
    public enum ViewProjectionOption
    {
      UserEdit = -1,
      WorkPlaneAndView,
      View,
      ViewProjection,
      TwoDirections
    }

    /// <summary>
    /// Follows whichever document is active at each read, so the helpers below act on the current
    /// active document. It is 0 when no document is active, and each helper returns early when its
    /// lookup yields null.
    /// </summary>
    public uint DocumentSerialNumber => RhinoDoc.ActiveDoc?.RuntimeSerialNumber ?? 0;

    /// <summary>
    /// Reads and writes the T1 end of the shared AngleRange interval; no value is stored in this
    /// class.
    /// </summary>
    public double MaxRange
    {
      get => DraftAngleAnalysisSettings.AngleRange.T1;
      set
      {
        var old_value = MaxRange;
        // SetProperty works on a local copy, so it only tells whether the value differs. The value
        // itself is stored by rebuilding the settings interval with the current MinRange as its
        // lower end.
        var changed = SetProperty (value, ref old_value, nameof(MaxRange));
        if (changed)
        {
          DraftAngleAnalysisSettings.AngleRange = new Interval (MinRange, value);
          RaisePropertyChanged(nameof(MaxRange));
          // MidRange is computed from both ends, so it must be announced again whenever either end
          // changes.
          RaisePropertyChanged(nameof(MidRange));
        }
      }
    }

    /// <summary>
    /// Mean of the two ends as text with two decimals, formatted for the current culture; for
    /// example, MinRange 0 and MaxRange 5 give "2.50".
    /// </summary>
    public string MidRange => ((MaxRange + MinRange) / 2).ToString("N2");

    public double MinRange
    {
      get => DraftAngleAnalysisSettings.AngleRange.T0;
      set
      {
        var old_value = MinRange;
        var changed = SetProperty (value, ref old_value, nameof(MinRange));
        if (changed)
        {
          // Rebuilt with the current MaxRange as the upper end. The interval is not reordered, so
          // a MinRange above MaxRange is stored as given.
          DraftAngleAnalysisSettings.AngleRange = new Interval (value, MaxRange);

          RaisePropertyChanged(nameof(MinRange));
          RaisePropertyChanged(nameof(MidRange));
        }
      }
    }

    public bool ShowIsoCurve
    {
      get => DraftAngleAnalysisSettings.ShowIsoCurves;
      set
      {
        var old_value = ShowIsoCurve;
        var changed = SetProperty (value, ref old_value, nameof(ShowIsoCurve));
        if (changed)
        {
          DraftAngleAnalysisSettings.ShowIsoCurves = value;
          RaisePropertyChanged(nameof(ShowIsoCurve));

          // Redraw the view to update the isocurves
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    /// <summary>
    /// These three flags live only in this class and are not written to the settings.
    /// </summary>
    bool m_add_min_draft_curves;
    public bool AddMinDraftCurves
    {
      get => m_add_min_draft_curves;
      set => SetProperty(value, ref m_add_min_draft_curves, nameof(AddMinDraftCurves));
    }

    bool m_add_max_draft_curves;
    public bool AddMaxDraftCurves
    {
      get => m_add_max_draft_curves;
      set => SetProperty(value, ref m_add_max_draft_curves, nameof(AddMaxDraftCurves));
    }

    bool m_add_parting_curves;
    public bool AddPartingCurves
    {
      get => m_add_parting_curves;
      set => SetProperty(value, ref m_add_parting_curves, nameof(AddPartingCurves));
    }

    /// <summary>
    /// Rebuilt on every read. Indexes 0 to 4 hold five fixed localized entries. After them come the
    /// names of the active document's named construction planes in table order, so a named plane's
    /// index is 5 plus its position.
    /// </summary>
    public List<string> ViewProjectionsOptionList
    {
      get
      {
        var list = new List<string>
        {
          LocalizeString("CPlane Z", 2033),
          LocalizeString("World Z", 2032),
          LocalizeString("View based", 2034),
          LocalizeString("Two points", 2035),
          LocalizeString("Curve or edge", 2036)
        };

        using (var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber))
        {
          if (doc == null)
            return list;

          var named_planes = doc.NamedConstructionPlanes.Select(c => c.Name).ToList();
          if (named_planes.Any())
            list.AddRange(named_planes);
        }

        return list;
      }
    }

    /// <summary>
    /// Index into ViewProjectionsOptionList; it starts at 0, the CPlane Z entry.
    /// </summary>
    int m_selected_projection_option_index;
    public int SelectedProjectionOptionIndex
    {
      get => m_selected_projection_option_index;
      set
      {
        //A value of -1 would mean that no option is selected, which we don't want
        if (value == -1)
          value = 0;

        if(SetProperty(value, ref m_selected_projection_option_index, nameof(SelectedProjectionOptionIndex)))
        {
          var do_set_projection_click = true;

          // Indexes 3 (Two points) and 4 (Curve or edge) need interactive picks. Selecting them
          // only records the choice, and the pick runs when SetViewProjectionClick is called
          // separately. Every other index applies its direction at once.
          switch (value)
          {
            case 3:
            case 4:
              do_set_projection_click = false;
              break;
          }
          if (do_set_projection_click)
            SetViewProjectionClick();
        }
      }
    }
    
    public bool SetButtonEnabled { get; set; }

    /// <summary>
    /// Turns the selected list entry into a direction, stores it in DirectionVector and the up
    /// direction setting, then redraws the document's views. A helper result of Vector3d.Unset
    /// leaves the previous direction in place; that result comes from a cancelled pick or a missing
    /// view or plane.
    /// </summary>
    public void SetViewProjectionClick()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      if (doc == null)
        return;

      // Focus goes to the main window before any of the picks below prompts there.
      RhinoApp.SetFocusToMainWindow();

      switch (SelectedProjectionOptionIndex)
      {
        case 0:
          var cplane_zaxis = GetDirectionFromCPlane();
          if(cplane_zaxis != Vector3d.Unset)
            DirectionVector = cplane_zaxis;
          break;
        case 1:
            // World Z is fixed and needs no lookup.
            DirectionVector = Vector3d.ZAxis;
          break;
        case 2:
          var camera_direction = GetDirectionFromCameraView();
          if (camera_direction != Vector3d.Unset)
            DirectionVector = camera_direction;
          break;
        case 3:
          var direction_from_line = GetDirectionFromLine();
          if (direction_from_line != Vector3d.Unset)
            DirectionVector = direction_from_line;
          break;

        case 4:
          var direction_from_curve = GetDirectionFromCurve();
          if (direction_from_curve != Vector3d.Unset)
            DirectionVector = direction_from_curve;
          break;

        // Indexes from 5 up are named construction planes. For example, index 5 reads list entry
        // 5, the first plane name, and looks the plane up by that name.
        default:
          var name = ViewProjectionsOptionList[SelectedProjectionOptionIndex];
          var named_plane_direction = GetDirectionFromNamedView(name);
          if (named_plane_direction != Vector3d.Unset)
            DirectionVector = named_plane_direction;
          break;
      }
      DraftAngleAnalysisSettings.UpDirection = DirectionVector;
      // Only this document's views are redrawn here, while the DirectionVector setter redraws all
      // documents when the value changes.
      doc.Views.Redraw();
    }

    /// <summary>
    /// Returns the Z axis of the active viewport's construction plane, or Unset when there is no
    /// document or no active view.
    /// </summary>
    Vector3d GetDirectionFromCPlane()
    {
      var result_dir = Vector3d.Unset;
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      if (doc != null)
      {
        var active_view = doc.Views.ActiveView;
        if (active_view != null)
        {
          result_dir = active_view.ActiveViewport.ConstructionPlane().ZAxis;
        }
      }

      return result_dir;
    }

    /// <summary>
    /// Does nothing for a null or empty list, so callers can pass GetAnalysisObjects' result
    /// without checking it.
    /// </summary>
    void SetAnalysisState(List<ObjRef> analysisObjRefs, bool enabled)
    {
      if (analysisObjRefs != null && analysisObjRefs.Any())
        AnalysisDisplayPanel.EnableAnalysisMode(analysisObjRefs, VisualAnalysisMode.RhinoDraftAngleAnalysisModeId, enabled);
    }

    /// <summary>
    /// Returns every document object currently shown in draft angle analysis mode, as ObjRefs, or
    /// null when no document is found.
    /// </summary>
    List<ObjRef> GetAnalysisObjects()
    {
      using (var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber))
      {
        if (doc == null)
          return null;
        var draft_mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoDraftAngleAnalysisModeId);
        return doc.Objects.Where(c => c.InVisualAnalysisMode(draft_mode)).Select(c => new ObjRef(doc, c.Id)).ToList();
      }
    }

    /// <summary>
    /// Returns the direction from the first picked point to the second, not normalized: picking
    /// (0,0,0) then (0,0,5) gives (0,0,5). Returns Unset when either pick is cancelled.
    /// </summary>
    Vector3d GetDirectionFromLine()
    {
      var analysis_objects = GetAnalysisObjects();
      // Analysis display is switched off on the analysed objects while the user picks. It is
      // switched back on before returning, on every path.
      SetAnalysisState(analysis_objects, false);

      // Get start point ...
      var gp = new Rhino.Input.Custom.GetPoint();
      gp.SetCommandPrompt(LocalizeString("Select first point for direction line", 2217));
      gp.Get();
      if (gp.Result() != GetResult.Point)
      {
        SetAnalysisState(analysis_objects, true);
        //Cancel this thing again and set the button back to no direction
        return Vector3d.Unset;
      }

      // Use previous point as base point and draw dynamic line while selecting end point ...
      var gp2 = new Rhino.Input.Custom.GetPoint();
      gp2.SetCommandPrompt(LocalizeString("Select second point for direction line", 2218));
      // The first point becomes the base for the second pick, and a line is drawn from it while
      // the cursor moves.
      gp2.SetBasePoint(gp.Point(), true);
      gp2.DrawLineFromPoint(gp.Point(), true);
      gp2.Get();

      Rhino.Geometry.Vector3d result_vector;
      if (gp2.Result() == GetResult.Point)
      {
        result_vector = new Rhino.Geometry.Line(gp.Point(), gp2.Point()).Direction;
      }
      else
      {
        //Cancel this thing again and set the button back to no direction
        result_vector = Vector3d.Unset;
      }
      SetAnalysisState(analysis_objects, true);
      return result_vector;
    }

    /// <summary>
    /// Takes a direction from a picked curve, brep edge or mesh edge. Returns Unset on cancel or
    /// when the pick is of no usable kind.
    /// </summary>
    Vector3d GetDirectionFromCurve()
    {
      var analysis_objects = GetAnalysisObjects();
      SetAnalysisState(analysis_objects, false);

      var obj = new Rhino.Input.Custom.GetObject();
      obj.SetCommandPrompt(LocalizeString("Select curve or edge for direction", 2219));
      obj.GeometryFilter = ObjectType.Curve | ObjectType.EdgeFilter | ObjectType.MeshEdge;
      obj.Get();
      if(obj.Result() != GetResult.Object)
      {
        SetAnalysisState(analysis_objects, true);

        //Cancel this thing again and set the button back to no direction
        return Rhino.Geometry.Vector3d.Unset;
      }

      var rhino_object = obj.Object(0).Object();
      // The display is restored as soon as the pick finishes and before the geometry is read, so
      // the early returns below need no restore of their own.
      SetAnalysisState(analysis_objects, true);

      switch (rhino_object.ObjectType)
      {
        case ObjectType.Curve:
          // Treat like a direction line
          var intcur = rhino_object.Geometry as Rhino.Geometry.Curve;
          if (intcur == null)
            return Vector3d.Unset;
          // The start tangent is a unit vector, so the curve's own direction sets the sign.
          return intcur.TangentAtStart;

        case ObjectType.Mesh:
          {
            // A whole mesh can arrive here; only a pick that carries a mesh topology edge index
            // gives a direction.
            var is_mesh_edge = obj.Objects().Length >= 1 && obj.Objects()[0].GeometryComponentIndex.ComponentIndexType == ComponentIndexType.MeshTopologyEdge;
            if (!is_mesh_edge)
              return Rhino.Geometry.Vector3d.Unset;

            var intmesh = obj.Objects()[0].Mesh();
            if (intmesh == null)
              return Vector3d.Unset;

            // The edge line runs from its first to its second topology vertex and is not
            // normalized, so its length is the edge length.
            var mesh_direction = intmesh.TopologyEdges.EdgeLine(obj.Objects()[0].GeometryComponentIndex.Index).Direction;
            if (!mesh_direction.IsValid)
              return Vector3d.Unset;
            return mesh_direction;
          }

        case ObjectType.Brep:
          {
            // Only a pick whose component index is of type BrepTrim goes on; the edge taken from
            // the ObjRef must be valid, and its start tangent is returned.
            var is_brep_edge = obj.Objects().Length >= 1 && obj.Objects()[0].GeometryComponentIndex.ComponentIndexType == ComponentIndexType.BrepTrim;
            if (!is_brep_edge)
              return  Rhino.Geometry.Vector3d.Unset;

            var inted = obj.Objects()[0].Edge();
            if (!inted.IsValid)
              return Rhino.Geometry.Vector3d.Unset;

            return inted.TangentAtStart;
          }

        default:
           return Rhino.Geometry.Vector3d.Unset;
      }
    }

    Vector3d GetDirectionFromCameraView()
    {
      using (var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber))
      {
        if (doc == null)
          return Vector3d.Unset;
        // The camera direction points from the camera into the scene; negating it gives the
        // direction back toward the viewer.
        return doc.Views.ActiveView.ActiveViewport.CameraDirection*-1;
      }
    }

    Vector3d GetDirectionFromNamedView(string planeName)
    {
      Vector3d plane_z = Vector3d.Unset;

      using (var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber))
      {
        if (doc == null)
          return Vector3d.Unset;

        // Names are compared exactly. With duplicate names the first plane in the table is used,
        // and no match returns Unset.
        var my_plane = doc.NamedConstructionPlanes.FirstOrDefault(c => c.Name == planeName);
        if (my_plane != null)
          plane_z = my_plane.Plane.ZAxis;
      }
      return plane_z;
    }

    /// <summary>
    /// Stored only in the settings up direction; a change redraws every open document so the
    /// analysis display follows it.
    /// </summary>
    public Vector3d DirectionVector
    {
      get => DraftAngleAnalysisSettings.UpDirection;
      set
      {
        var old_value = DirectionVector;
        var changed = SetProperty(value, ref old_value, nameof(DirectionVector));
        if (changed)
        {
            DraftAngleAnalysisSettings.UpDirection = value;
            RaisePropertyChanged(nameof(DirectionVector));
            AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

  }
}
