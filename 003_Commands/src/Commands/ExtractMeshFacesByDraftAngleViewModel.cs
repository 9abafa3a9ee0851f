/*
 * Finds the faces of a mesh whose normals lie within a start-to-end angle range, measured against
 * the direction from the view target back to the camera, and previews them with a HilightMesh.
 * SetRefresh ties every PropertyChanged to UpdateView. After that, each change to an angle or the
 * mode, whether it comes from the dialog bindings or the command-line loop, rebuilds the face
 * list, the prompt and the highlight lines. Dialog and CommandLine both turn the highlight off and
 * redraw before they return. The found indices then feed SelectResultsInDoc, and the highlight
 * lines feed AddDisplayLinesToDoc.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
  /// <summary>
  /// Holds the start and end draft angles and the mode, rebuilds the list of faces whose normal
  /// makes an angle within the range with the view direction (towards the camera), previews them,
  /// and runs the dialog or the command-line loop. Its static AddDisplayLinesToDoc is shared by the
  /// other mesh face and edge tools.
  /// </summary>
  class ExtractMeshFacesByDraftAngleViewModel : ViewModel
  {
    readonly RhinoDoc m_doc;
    readonly ObjRef m_objref;
    readonly Mesh m_mesh;
    /// <summary>
    /// This is the caller's own list, cleared and refilled on every rebuild, so the caller reads
    /// the result through its reference.
    /// </summary>
    readonly List<int> m_index_array;
    readonly HilightMesh m_hilights = new HilightMesh();
    readonly ExtractMeshFacesByDraftAngleDlg m_dlg;
    double m_start, m_end;
    CommandMode m_mode;

    public ExtractMeshFacesByDraftAngleViewModel(RhinoDoc doc, ObjRef objref, Mesh mesh, List<int> idxArray, double startDraftAngleInDegrees, double endDraftAngleInDegrees, CommandMode mode)
    {
      m_doc = doc;
      m_objref = objref;
      m_mesh = mesh;
      m_index_array = idxArray;
      m_start = startDraftAngleInDegrees;
      m_end = endDraftAngleInDegrees;
      m_mode = mode;
      // The dialog gets this object as DataContext. Its property changes reach UpdateView only
      // once SetRefresh has attached the handler.
      m_dlg = new ExtractMeshFacesByDraftAngleDlg(mode) { DataContext = this };
    }

    public double StartDraftAngleInDegrees
    {
      get { return m_start; }
      set { SetProperty(value, ref m_start, nameof(StartDraftAngleInDegrees)); }
    }

    public double EndDraftAngleInDegrees
    {
      get { return m_end; }
      set { SetProperty(value, ref m_end, nameof(EndDraftAngleInDegrees)); }
    }

    public CommandMode Mode
    {
      get { return m_mode; }
      set { SetProperty(value, ref m_mode, nameof(Mode)); }
    }

    /// <summary>Rebuilds the face list now and on every property change.</summary>
    public void SetRefresh()
    {
      // Each call adds one more handler, so calling SetRefresh twice rebuilds twice per change.
      PropertyChanged += (sender, e) => UpdateView();
      UpdateView();
    }

    /// <summary>The view direction: from the target towards the camera of the active viewport.</summary>
    Vector3d ViewDirection()
    {
      var viewport = m_doc.Views.ActiveView?.ActiveViewport;
      // The camera direction is negated so the vector points back toward the camera. In a top view
      // looking down minus Z this gives plus Z, so an upward-facing face measures 0 degrees. With
      // no active viewport, world Z is used.
      var dir = viewport == null ? Vector3d.ZAxis : -viewport.CameraDirection;
      dir.Unitize();
      return dir;
    }

    void MakeDraftAngleFaceList()
    {
      m_index_array.Clear();
      if (m_mesh == null) return;
      var dir = ViewDirection();
      // The ends may come in either order: start 60 and end 30 still accept 30 to 60 inclusive.
      double lo = Math.Min(m_start, m_end), hi = Math.Max(m_start, m_end);
      // Normals are computed so that FaceNormals has an entry for every face index the loop reads.
      m_mesh.FaceNormals.ComputeFaceNormals();
      for (int i = 0; i < m_mesh.Faces.Count; i++)
      {
        // VectorAngle returns 0 to pi radians, so the angle falls in 0 to 180 degrees, the same
        // bounds the command-line options allow. A vertical wall seen from the top measures 90.
        var angle = RhinoMath.ToDegrees(Vector3d.VectorAngle(new Vector3d(m_mesh.FaceNormals[i]), dir));
        if (angle >= lo && angle <= hi)
          m_index_array.Add(i);
      }
    }

    public void UpdateView()
    {
      m_doc.Objects.UnselectAll();
      // The highlight stays off while its lines are rebuilt and is switched back on only after
      // MakeFaceLines.
      m_hilights.Enabled = false;
      MakeDraftAngleFaceList();
      RhinoApp.SetCommandPrompt(string.Format(Localization.LocalizeString("Selected {0} faces", 328), m_index_array.Count));
      m_hilights.MakeFaceLines(m_mesh, m_index_array, Mode);
      m_hilights.Enabled = true;
      m_doc.Views.Redraw();
    }

    public Result Dialog()
    {
      string title, default_btn;
      if (Mode == CommandMode.SelectFaces)
      {
        title = Localization.LocalizeString("Select Mesh Faces by Draft Angle", 527);
        default_btn = Localization.LocalizeString("Select", 618);
      }
      else
      {
        title = Localization.LocalizeString("Extract Mesh Faces by Draft Angle", 528);
        default_btn = Localization.LocalizeString("Extract", 289);
      }
      var dlg = new CommandDialog { Title = title, Content = m_dlg };
      dlg.DefaultButton.Text = default_btn;
      // The highlight is switched off after the dialog closes, whatever result it returns.
      var rc = dlg.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }

    public Result CommandLine()
    {
      var result = Result.Success;
      bool border = Mode == CommandMode.Border;
      bool copy = Mode == CommandMode.CopyFaces;
      bool select = Mode == CommandMode.SelectFaces;
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 329));
      go.AcceptNothing(true);
      while (result == Result.Success)
      {
        go.ClearCommandOptions();
        // The options are rebuilt on each pass so they show the current values, each limited to 0
        // to 180 degrees.
        var start = new OptionDouble(StartDraftAngleInDegrees, 0.0, 180.0);
        var end = new OptionDouble(EndDraftAngleInDegrees, 0.0, 180.0);
        var border_toggle = new OptionToggle(border, Localization.LocalizeCommandOptionValue("No", 456), Localization.LocalizeCommandOptionValue("Yes", 457));
        var copy_toggle = new OptionToggle(copy, Localization.LocalizeCommandOptionValue("No", 458), Localization.LocalizeCommandOptionValue("Yes", 459));
        int opt_start = go.AddOptionDouble(Localization.LocalizeCommandOptionName("StartAngle", 345), ref start);
        int opt_end = go.AddOptionDouble(Localization.LocalizeCommandOptionName("EndAngle", 346), ref end);
        int opt_border = -1, opt_copy = -1;
        // SelectFaces mode offers only the angles. MakeCopy appears only while BorderOnly is off.
        if (!select)
        {
          opt_border = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BorderOnly", 343), ref border_toggle);
          if (!border)
            opt_copy = go.AddOptionToggle(Localization.LocalizeCommandOptionName("MakeCopy", 344), ref copy_toggle);
        }

        var get_rc = go.Get();
        // Enter ends the loop with the angles as they are.
        result = get_rc == GetResult.Nothing ? Result.Success : go.CommandResult();
        if (result != Result.Success)
          break;
        // Any result other than an option choice ends the loop.
        if (get_rc != GetResult.Option || go.Option() == null)
          break;

        int index = go.Option().Index;
        if (index == opt_start)
          StartDraftAngleInDegrees = start.CurrentValue;
        else if (index == opt_end)
          EndDraftAngleInDegrees = end.CurrentValue;
        else if (index == opt_border)
        {
          border = border_toggle.CurrentValue;
          // Toggling BorderOnly clears the copy flag. Turning BorderOnly off returns the mode to
          // Extract, not CopyFaces.
          copy = false;
          Mode = border ? CommandMode.Border : CommandMode.Extract;
        }
        else if (index == opt_copy)
        {
          copy = copy_toggle.CurrentValue;
          Mode = copy ? CommandMode.CopyFaces : CommandMode.Extract;
        }
      }
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return result;
    }

    public Result AddDisplayLinesToDoc(ObjectAttributes attribs)
    {
      // The instance overload always joins the preview lines.
      return AddDisplayLinesToDoc(attribs, m_doc, m_hilights, true);
    }

    /// <summary>Selects the found faces of the mesh object as sub-objects.</summary>
    public Result SelectResultsInDoc()
    {
      return ExtractMeshFacesByEdgeLengthCommand.SelectMeshFaces(m_doc, m_objref, m_index_array);
    }

    /// <summary>
    /// Adds the preview lines to the document as curves (joined when joinResults is set) with the
    /// given attributes and selects them; Failure when there is nothing to add.
    /// </summary>
    public static Result AddDisplayLinesToDoc(ObjectAttributes attribs, RhinoDoc doc, HilightMesh hilights, bool joinResults)
    {
      if (doc == null || hilights == null || hilights.Lines.Count == 0)
        return Result.Failure;
      // Each preview line becomes one LineCurve. When joinResults is set, JoinCurves merges
      // segments that touch within the model tolerance into longer curves.
      IEnumerable<Curve> curves = hilights.Lines.Select(l => (Curve)new LineCurve(l));
      if (joinResults)
        curves = Curve.JoinCurves(curves, doc.ModelAbsoluteTolerance);
      int added = 0;
      foreach (var curve in curves)
      {
        var id = doc.Objects.AddCurve(curve, attribs);
        // A curve the document rejects is skipped and not counted, so the method returns Failure
        // only when no curve was added.
        if (id == Guid.Empty) continue;
        doc.Objects.Select(id);
        added++;
      }
      doc.Views.Redraw();
      return added > 0 ? Result.Success : Result.Failure;
    }
  }
}
