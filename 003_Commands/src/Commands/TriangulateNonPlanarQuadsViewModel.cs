using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
  /// <summary>
  /// Data and work of TriangulateNonPlanarQuads: which quads of the mesh count as out of plane (by
  /// distance, by angle or by both), how each of them is split into two triangles, and the edited
  /// mesh put back into the document.
  /// </summary>
  class TriangulateNonPlanarQuadsViewModel : ViewModel
  {
    readonly RhinoDoc m_doc;
    readonly ObjRef m_mesh_ref;
    double m_angle_in_degrees;
    double m_distance;
    int m_selection_method;
    int m_split_method;

    public TriangulateNonPlanarQuadsViewModel(RhinoDoc doc, ObjRef meshRef, double angleInDegrees, double distance, int selectionMethod, int splitMethod)
    {
      m_doc = doc;
      m_mesh_ref = meshRef;
      m_angle_in_degrees = angleInDegrees;
      m_distance = distance;
      m_selection_method = selectionMethod;
      m_split_method = splitMethod;
    }

    /// <summary>A quad is out of plane when its diagonals pass farther apart than this.</summary>
    public double Distance
    {
      get => m_distance;
      set => SetProperty(Math.Max(0, value), ref m_distance);
    }

    /// <summary>A quad is out of plane when its two triangles fold by more than this, in degrees.</summary>
    public double AngleInDegrees
    {
      get => m_angle_in_degrees;
      set => SetProperty(Math.Max(0, value), ref m_angle_in_degrees);
    }

    /// <summary>0 distance, 1 angle, 2 both limits.</summary>
    public int SelectionMethod
    {
      get => m_selection_method;
      set => SetProperty(value, ref m_selection_method);
    }

    /// <summary>
    /// 0 shortest diagonal, 1 longest diagonal, 2 minimum area, 3 maximum area, 4 minimum angle,
    /// 5 maximum angle.
    /// </summary>
    public int SplitMethod
    {
      get => m_split_method;
      set => SetProperty(value, ref m_split_method);
    }

    Mesh Mesh => m_mesh_ref?.Mesh();

    /// <summary>Shows the current values in the dialog or prompt.</summary>
    public void UpdateView()
    {
      RaisePropertyChanged(string.Empty);
    }

    /// <summary>Options on the command line; Enter accepts them.</summary>
    public Result CommandLine()
    {
      var selection_methods = new[] { "Distance", "Angle", "Both" };
      var split_methods = new[] { "ShortestDiagonal", "LongestDiagonal", "MinimumArea", "MaximumArea", "MinimumAngle", "MaximumAngle" };
      while (true)
      {
        var go = new GetOption();
        go.SetCommandPrompt(Localization.LocalizeString("Triangulate quad if out of plane by", 301));
        go.AcceptNothing(true);
        var distance = new OptionDouble(Distance, true, 0.0);
        var angle = new OptionDouble(AngleInDegrees, true, 0.0);
        int distance_index = go.AddOptionDouble("Distance", ref distance);
        int angle_index = go.AddOptionDouble("Angle", ref angle);
        int selection_index = go.AddOptionList("SelectBy", selection_methods, Math.Max(0, Math.Min(2, SelectionMethod)));
        int split_index = go.AddOptionList("SplitMethod", split_methods, Math.Max(0, Math.Min(5, SplitMethod)));
        var rc = go.Get();
        if (rc == GetResult.Nothing)
          return Result.Success;
        if (rc != GetResult.Option)
          return Result.Cancel;
        var option = go.Option();
        if (option.Index == distance_index)
          Distance = distance.CurrentValue;
        else if (option.Index == angle_index)
          AngleInDegrees = angle.CurrentValue;
        else if (option.Index == selection_index)
          SelectionMethod = option.CurrentListOptionIndex;
        else if (option.Index == split_index)
          SplitMethod = option.CurrentListOptionIndex;
      }
    }

    public Result Dialog()
    {
      var dialog = new CommandDialog
      {
        Title = Localization.LocalizeString("Triangulate Non-Planar Quads", 302),
        Content = new TriangulateNonPlanarQuadsDlg(1.0, SelectionMethod),
        DataContext = this,
        Resizable = false
      };
      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Takes the limit from a picked quad of the mesh: its diagonal distance (which 0) or its fold
    /// angle (which 1).
    /// </summary>
    public void SetValueByFace(int which)
    {
      var mesh = Mesh;
      if (mesh == null)
        return;
      var gf = new GetObject();
      gf.SetCommandPrompt(Localization.LocalizeString("Select quad", 150));
      gf.GeometryFilter = ObjectType.MeshFace;
      if (gf.Get() != GetResult.Object)
        return;
      var face_index = gf.Object(0).GeometryComponentIndex.Index;
      if (face_index < 0 || face_index >= mesh.Faces.Count || !mesh.Faces[face_index].IsQuad)
        return;
      var face = mesh.Faces[face_index];
      Corners(mesh, face, out var a, out var b, out var c, out var d);
      if (which == 0)
        Distance = DiagonalDistance(a, b, c, d);
      else
        AngleInDegrees = RhinoMath.ToDegrees(Math.Min(Fold(a, b, c, d), Fold(b, c, d, a)));
    }

    /// <summary>Splits the out-of-plane quads and replaces the mesh in the document.</summary>
    public void UpdateDoc()
    {
      var mesh = Mesh?.DuplicateMesh();
      if (mesh == null)
        return;
      int split = 0;
      int count = mesh.Faces.Count;
      for (int i = 0; i < count; i++)
      {
        var face = mesh.Faces[i];
        if (!face.IsQuad)
          continue;
        Corners(mesh, face, out var a, out var b, out var c, out var d);
        if (!IsOutOfPlane(a, b, c, d))
          continue;
        if (SplitAlongAC(a, b, c, d))
        {
          mesh.Faces.SetFace(i, face.A, face.B, face.C);
          mesh.Faces.AddFace(face.A, face.C, face.D);
        }
        else
        {
          mesh.Faces.SetFace(i, face.A, face.B, face.D);
          mesh.Faces.AddFace(face.B, face.C, face.D);
        }
        split++;
      }
      if (split > 0)
      {
        mesh.Normals.ComputeNormals();
        m_doc.Objects.Replace(m_mesh_ref.ObjectId, mesh);
        m_doc.Views.Redraw();
      }
      RhinoApp.WriteLine(Localization.LocalizeString("{0} quads triangulated.", 303), split);
    }

    bool IsOutOfPlane(Point3d a, Point3d b, Point3d c, Point3d d)
    {
      // Planar quads read a few rounding errors off their single precision vertices.
      bool by_distance = DiagonalDistance(a, b, c, d) > Distance + RhinoMath.SqrtEpsilon;
      bool by_angle = RhinoMath.ToDegrees(Math.Min(Fold(a, b, c, d), Fold(b, c, d, a))) > AngleInDegrees + RhinoMath.SqrtEpsilon;
      switch (SelectionMethod)
      {
        case 1: return by_angle;
        case 2: return by_distance && by_angle;
        default: return by_distance;
      }
    }

    /// <summary>True to split along the diagonal a-c, false along b-d.</summary>
    bool SplitAlongAC(Point3d a, Point3d b, Point3d c, Point3d d)
    {
      switch (SplitMethod)
      {
        case 1: return a.DistanceTo(c) >= b.DistanceTo(d);
        case 2: return Area(a, b, c) + Area(a, c, d) <= Area(a, b, d) + Area(b, c, d);
        case 3: return Area(a, b, c) + Area(a, c, d) >= Area(a, b, d) + Area(b, c, d);
        case 4: return Fold(a, b, c, d) <= Fold(b, c, d, a);
        case 5: return Fold(a, b, c, d) >= Fold(b, c, d, a);
        default: return a.DistanceTo(c) <= b.DistanceTo(d);
      }
    }

    static void Corners(Mesh mesh, MeshFace face, out Point3d a, out Point3d b, out Point3d c, out Point3d d)
    {
      a = mesh.Vertices[face.A];
      b = mesh.Vertices[face.B];
      c = mesh.Vertices[face.C];
      d = mesh.Vertices[face.D];
    }

    /// <summary>How far apart the two diagonals pass: 0 for a planar quad.</summary>
    static double DiagonalDistance(Point3d a, Point3d b, Point3d c, Point3d d)
    {
      var ac = new Line(a, c);
      var bd = new Line(b, d);
      if (!Intersection.LineLine(ac, bd, out double s, out double t, 0.0, true))
        return 0.0;
      return ac.PointAt(s).DistanceTo(bd.PointAt(t));
    }

    /// <summary>The angle, in radians, between the triangles a-b-c and a-c-d folded along a-c.</summary>
    static double Fold(Point3d a, Point3d b, Point3d c, Point3d d)
    {
      var n1 = Vector3d.CrossProduct(b - a, c - a);
      var n2 = Vector3d.CrossProduct(c - a, d - a);
      if (n1.IsZero || n2.IsZero)
        return 0.0;
      return Vector3d.VectorAngle(n1, n2);
    }

    static double Area(Point3d a, Point3d b, Point3d c)
    {
      return 0.5 * Vector3d.CrossProduct(b - a, c - a).Length;
    }
  }
}
