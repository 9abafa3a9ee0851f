using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.MoveUvn
{
  /// <summary>
  /// Settings and grip moves of the MoveUVN panel: the selected grips move along the U, V and
  /// normal directions of their surface at each grip.
  /// </summary>
  public class MoveUvnViewModel : INotifyPropertyChanged
  {
    public enum EMoveDir { MdWest, MdEast, MdSouth, MdNorth, MdDown, MdUp }

    readonly RhinoDoc m_doc;
    // The grips moved since the last commit; handed to the command so it can commit them too.
    readonly TransformObjectList m_oblist = new TransformObjectList();
    bool m_draw;

    public MoveUvnViewModel(RhinoDoc doc)
    {
      m_doc = doc;
    }

    public event PropertyChangedEventHandler PropertyChanged;

    void OnPropertyChanged(string name)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }

    double m_slider_scale = 1.0;
    public double SliderScale
    {
      get => m_slider_scale;
      set { if (m_slider_scale == value) return; m_slider_scale = value; OnPropertyChanged(nameof(SliderScale)); }
    }

    int m_move_mode;
    public int MoveMode
    {
      get => m_move_mode;
      set { if (m_move_mode == value) return; m_move_mode = value; OnPropertyChanged(nameof(MoveMode)); }
    }

    bool? m_u_symmetry = false;
    public bool? USymmetry
    {
      get => m_u_symmetry;
      set { if (m_u_symmetry == value) return; m_u_symmetry = value; OnPropertyChanged(nameof(USymmetry)); }
    }

    bool? m_v_symmetry = false;
    public bool? VSymmetry
    {
      get => m_v_symmetry;
      set { if (m_v_symmetry == value) return; m_v_symmetry = value; OnPropertyChanged(nameof(VSymmetry)); }
    }

    public bool ShiftKey { get; set; }
    public bool ControlKey { get; set; }

    /// <summary>Turns the preview of the moved grips on or off.</summary>
    public void EnableDraw(bool enable)
    {
      m_draw = enable;
      m_doc?.Views.Redraw();
    }

    /// <summary>One step of the scale along the direction of a panel button, committed at once.</summary>
    public void MoveSelectedGrips(EMoveDir dir)
    {
      double s = SliderScale;
      switch (dir)
      {
        case EMoveDir.MdWest: MoveGrips(-s, 0, 0); break;
        case EMoveDir.MdEast: MoveGrips(s, 0, 0); break;
        case EMoveDir.MdSouth: MoveGrips(0, -s, 0); break;
        case EMoveDir.MdNorth: MoveGrips(0, s, 0); break;
        case EMoveDir.MdDown: MoveGrips(0, 0, -s); break;
        case EMoveDir.MdUp: MoveGrips(0, 0, s); break;
      }
      ReplaceOwnerSurfaces();
    }

    /// <summary>
    /// Slider positions (-64..64) as offsets from where the grips were when the drag began: a full
    /// slider moves the scale.
    /// </summary>
    public void MoveSelectedGripsRelative(int u, int v, int n)
    {
      EnableDraw(true);
      foreach (var grip in SelectedGrips())
        grip.UndoMove();
      double s = SliderScale / 64.0;
      MoveGrips(u * s, v * s, n * s);
    }

    /// <summary>
    /// Pulls each selected grip toward the middle of its two neighbours along U (direction 0) or
    /// V (direction 1), by the slider's percent.
    /// </summary>
    public void SmoothSelectedGrips(int direction, int amount)
    {
      EnableDraw(true);
      foreach (var grip in SelectedGrips())
      {
        grip.UndoMove();
        var owner = m_doc.Objects.FindId(grip.OwnerId);
        var srf = OwnerSurface(owner);
        if (srf == null || grip.GetSurfaceCVIndices(out var cvs) < 1)
          continue;
        int i = cvs[0].Item1, j = cvs[0].Item2;
        int di = direction == 0 ? 1 : 0, dj = direction == 0 ? 0 : 1;
        if (i - di < 0 || j - dj < 0 || i + di >= srf.Points.CountU || j + dj >= srf.Points.CountV)
          continue;
        srf.Points.GetPoint(i - di, j - dj, out Point3d a);
        srf.Points.GetPoint(i + di, j + dj, out Point3d b);
        var mid = 0.5 * (a + b);
        grip.Move((mid - grip.CurrentLocation) * (amount / 100.0));
        Remember(grip);
      }
    }

    /// <summary>Commits the moved grips into their owner objects.</summary>
    public void ReplaceOwnerSurfaces()
    {
      if (null == m_doc)
        return;
      foreach (RhinoObject owner in m_oblist.GripOwnerArray())
        m_doc.Objects.GripUpdate(owner, true);
      m_oblist.Clear();
      m_doc.Views.Redraw();
    }

    IEnumerable<GripObject> SelectedGrips()
    {
      if (null == m_doc)
        return new GripObject[0];
      return m_doc.Objects.GetSelectedObjects(false, true).OfType<GripObject>().ToList();
    }

    static NurbsSurface OwnerSurface(RhinoObject owner)
    {
      var geometry = owner?.Geometry;
      if (geometry is Brep brep && brep.Faces.Count == 1)
        geometry = brep.Faces[0].UnderlyingSurface();
      return (geometry as Surface)?.ToNurbsSurface();
    }

    /// <summary>The grip's U, V and normal directions, from the grip itself or from its surface at the grip.</summary>
    bool GripFrame(GripObject grip, out Vector3d u, out Vector3d v, out Vector3d n)
    {
      if (grip.GetGripDirections(out u, out v, out n))
        return true;
      var srf = OwnerSurface(m_doc.Objects.FindId(grip.OwnerId));
      if (srf == null || grip.GetSurfaceCVIndices(out var cvs) < 1)
        return false;
      var uv = srf.Points.GetGrevillePoint(cvs[0].Item1, cvs[0].Item2);
      if (!srf.Evaluate(uv.X, uv.Y, 1, out Point3d _, out Vector3d[] d) || d == null || d.Length < 2)
        return false;
      u = d[0]; v = d[1];
      n = Vector3d.CrossProduct(u, v);
      u.Unitize(); v.Unitize(); n.Unitize();
      return true;
    }

    void MoveGrips(double du, double dv, double dn)
    {
      foreach (var grip in SelectedGrips())
      {
        if (!GripFrame(grip, out Vector3d u, out Vector3d v, out Vector3d n))
          continue;
        grip.Move(du * u + dv * v + dn * n);
        Remember(grip);
      }
    }

    void Remember(GripObject grip)
    {
      if (!m_oblist.GripArray().Contains(grip))
        m_oblist.Add(grip);
      if (MoveUvnCommand.Instance != null)
        MoveUvnCommand.Instance.ObjList = m_oblist;
    }
  }
}
