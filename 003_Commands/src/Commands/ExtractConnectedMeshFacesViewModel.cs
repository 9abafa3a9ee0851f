using System;
using System.Collections.Generic;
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
  /// Holds the picked mesh faces and, grown from them across the mesh's edges, the connected faces:
  /// across edges whose two faces' normals make an angle less than (SelectFacesBy 0) or greater
  /// than (1) the angle between, or, for mesh parts (2), across welded edges (any edge with whole
  /// disjoint parts). Previews them, runs the command line and the panel, and selects or adds the
  /// result.
  /// </summary>
  class ExtractConnectedMeshFacesViewModel : ViewModel
  {
    readonly RhinoDoc m_doc;
    // Per mesh object: the picked faces and the connected faces found from them.
    readonly List<meshset> m_meshes = new List<meshset>();
    readonly Dictionary<Guid, List<int>> m_picked = new Dictionary<Guid, List<int>>();
    readonly Dictionary<Guid, List<int>> m_found = new Dictionary<Guid, List<int>>();
    readonly Dictionary<Guid, HilightMesh> m_hilights = new Dictionary<Guid, HilightMesh>();
    double m_angle;
    int m_select_by;
    bool m_whole_disjoint, m_join_output;
    CommandMode m_mode;

    public ExtractConnectedMeshFacesViewModel(RhinoDoc doc, double angleBetweenDegrees, bool wholeDisjoint, bool joinOutput, int selectFacesBy, CommandMode mode)
    {
      m_doc = doc;
      m_angle = angleBetweenDegrees;
      m_whole_disjoint = wholeDisjoint;
      m_join_output = joinOutput;
      m_select_by = selectFacesBy;
      m_mode = mode;
      PropertyChanged += (sender, e) => UpdateView();
    }

    public double AngleBetweenDegrees
    {
      get { return m_angle; }
      set { SetProperty(value, ref m_angle, nameof(AngleBetweenDegrees)); }
    }

    /// <summary>0: less than the angle, 1: greater than the angle, 2: mesh parts.</summary>
    public int SelectFacesBy
    {
      get { return m_select_by; }
      set { SetProperty(value, ref m_select_by, nameof(SelectFacesBy)); }
    }

    public bool WholeDisjoint
    {
      get { return m_whole_disjoint; }
      set { SetProperty(value, ref m_whole_disjoint, nameof(WholeDisjoint)); }
    }

    public bool JoinOutput
    {
      get { return m_join_output; }
      set { SetProperty(value, ref m_join_output, nameof(JoinOutput)); }
    }

    public CommandMode Mode
    {
      get { return m_mode; }
      set { SetProperty(value, ref m_mode, nameof(Mode)); }
    }

    bool MeshParts => 2 == m_select_by;

    /// <summary>The faces connected to the picked ones, the picked ones included.</summary>
    List<int> ConnectedFaces(Mesh mesh, IEnumerable<int> picked)
    {
      var found = new HashSet<int>(picked);
      var todo = new Queue<int>(found);
      var edges = mesh.TopologyEdges;
      mesh.FaceNormals.ComputeFaceNormals();
      while (todo.Count > 0)
      {
        int face = todo.Dequeue();
        foreach (int edge in edges.GetEdgesForFace(face))
        {
          if (MeshParts && !m_whole_disjoint && edges.IsEdgeUnwelded(edge))
            continue;
          foreach (int other in edges.GetConnectedFaces(edge))
          {
            if (found.Contains(other))
              continue;
            if (!MeshParts)
            {
              double angle = RhinoMath.ToDegrees(Vector3d.VectorAngle(new Vector3d(mesh.FaceNormals[face]), new Vector3d(mesh.FaceNormals[other])));
              // Both comparisons take the angle itself, as the other mesh face tools do.
              if (1 == m_select_by ? angle < m_angle : angle > m_angle)
                continue;
            }
            found.Add(other);
            todo.Enqueue(other);
          }
        }
      }
      var list = found.ToList();
      list.Sort();
      return list;
    }

    /// <summary>Rebuilds the connected faces of each mesh and their preview.</summary>
    public void UpdateView()
    {
      int count = 0;
      foreach (var set in m_meshes)
      {
        var found = ConnectedFaces(set.m_mesh, m_picked[set.m_id]);
        m_found[set.m_id] = found;
        count += found.Count;
        var hilight = m_hilights[set.m_id];
        hilight.Enabled = false;
        hilight.MakeFaceLines(set.m_mesh, found, Mode);
        hilight.Enabled = true;
      }
      RhinoApp.SetCommandPrompt(string.Format(Localization.LocalizeString("Selected {0} faces", 323), count));
      m_doc.Views.Redraw();
    }

    public void DisableHighlights()
    {
      foreach (var hilight in m_hilights.Values)
        hilight.Enabled = false;
      m_doc.Views.Redraw();
    }

    void AddPickedFace(ObjRef objref)
    {
      var mesh = objref.Mesh();
      if (null == mesh || ComponentIndexType.MeshFace != objref.GeometryComponentIndex.ComponentIndexType)
        return;
      if (!m_picked.TryGetValue(objref.ObjectId, out var faces))
      {
        m_meshes.Add(new meshset(objref.ObjectId, mesh));
        m_picked[objref.ObjectId] = faces = new List<int>();
        m_hilights[objref.ObjectId] = new HilightMesh();
      }
      if (!faces.Contains(objref.GeometryComponentIndex.Index))
        faces.Add(objref.GeometryComponentIndex.Index);
    }

    /// <summary>
    /// Asks for mesh faces, with the options of the mode; faces picked in an earlier run of the
    /// selection are kept, and Enter alone keeps them. Success once there are faces.
    /// </summary>
    public Result CommandLine()
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select mesh faces", 411));
      go.GeometryFilter = ObjectType.MeshFace;
      go.SubObjectSelect = true;
      go.AcceptNothing(true);
      for (; ; )
      {
        go.ClearCommandOptions();
        int opt_angle = -1, opt_select_by = -1, opt_measure = -1, opt_disjoint = -1, opt_join = -1, opt_border = -1, opt_copy = -1;
        var angle = new OptionDouble(m_angle, 0.0, 180.0);
        var select_by = new OptionToggle(1 == m_select_by, Localization.LocalizeCommandOptionValue("LessThan", 412), Localization.LocalizeCommandOptionValue("GreaterThan", 413));
        var disjoint = new OptionToggle(m_whole_disjoint, Localization.LocalizeCommandOptionValue("No", 414), Localization.LocalizeCommandOptionValue("Yes", 415));
        var join = new OptionToggle(m_join_output, Localization.LocalizeCommandOptionValue("No", 416), Localization.LocalizeCommandOptionValue("Yes", 417));
        var border = new OptionToggle(CommandMode.Border == Mode, Localization.LocalizeCommandOptionValue("No", 418), Localization.LocalizeCommandOptionValue("Yes", 419));
        var copy = new OptionToggle(CommandMode.CopyFaces == Mode, Localization.LocalizeCommandOptionValue("No", 420), Localization.LocalizeCommandOptionValue("Yes", 421));
        if (MeshParts)
        {
          opt_disjoint = go.AddOptionToggle(Localization.LocalizeCommandOptionName("WholeDisjointParts", 422), ref disjoint);
          opt_join = go.AddOptionToggle(Localization.LocalizeCommandOptionName("JoinOutput", 423), ref join);
        }
        else
        {
          opt_angle = go.AddOptionDouble(Localization.LocalizeCommandOptionName("AngleBetween", 424), ref angle);
          opt_select_by = go.AddOptionToggle(Localization.LocalizeCommandOptionName("SelectFacesBy", 425), ref select_by);
          opt_measure = go.AddOption(Localization.LocalizeCommandOptionName("MeasureAngle", 426));
        }
        // Selecting faces never moves or copies them, as in the panel.
        if (CommandMode.SelectFaces != Mode)
        {
          opt_border = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BorderOnly", 427), ref border);
          if (CommandMode.Border != Mode)
            opt_copy = go.AddOptionToggle(Localization.LocalizeCommandOptionName("MakeCopy", 428), ref copy);
        }

        var res = go.GetMultiple(1, 0);
        if (GetResult.Object == res)
        {
          foreach (var objref in go.Objects())
            AddPickedFace(objref);
          UpdateView();
          return m_meshes.Count > 0 ? Result.Success : Result.Nothing;
        }
        if (GetResult.Option == res)
        {
          int index = go.Option().Index;
          if (index == opt_angle)
            AngleBetweenDegrees = angle.CurrentValue;
          else if (index == opt_select_by)
            SelectFacesBy = select_by.CurrentValue ? 1 : 0;
          else if (index == opt_measure)
            GetAngleBetweenFaceNormals();
          else if (index == opt_disjoint)
            WholeDisjoint = disjoint.CurrentValue;
          else if (index == opt_join)
            JoinOutput = join.CurrentValue;
          else if (index == opt_border)
            Mode = border.CurrentValue ? CommandMode.Border : CommandMode.Extract;
          else if (index == opt_copy)
            Mode = copy.CurrentValue ? CommandMode.CopyFaces : CommandMode.Extract;
          continue;
        }
        if (GetResult.Nothing == res)
          return m_meshes.Count > 0 ? Result.Success : Result.Nothing;
        return Result.Cancel;
      }
    }

    public Result Dialog()
    {
      string title, button;
      if (CommandMode.SelectFaces == Mode)
      {
        title = Localization.LocalizeString("Select Connected Mesh Faces", 573);
        button = Localization.LocalizeString("Select", 574);
      }
      else
      {
        title = Localization.LocalizeString("Extract Connected Mesh Faces", 407);
        button = Localization.LocalizeString("Extract", 408);
      }
      var panel = new ExtractConnectedMeshFacesDlg(ExtractMeshFacesByEdgeLengthViewModel.GetIncrement(m_angle), Mode) { DataContext = this };
      var dlg = new CommandDialog { Title = title, Content = panel };
      dlg.DefaultButton.Text = button;
      return dlg.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
    }

    /// <summary>The angle between the normals of two picked mesh faces becomes the angle between.</summary>
    public void GetAngleBetweenFaceNormals()
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select faces to measure angle", 395));
      go.GeometryFilter = ObjectType.MeshFace;
      go.SubObjectSelect = true;
      if (GetResult.Object != go.GetMultiple(2, 2) || 2 != go.ObjectCount)
        return;
      var normals = new Vector3d[2];
      for (int i = 0; i < 2; i++)
      {
        var objref = go.Object(i);
        var mesh = objref.Mesh();
        if (null == mesh || ComponentIndexType.MeshFace != objref.GeometryComponentIndex.ComponentIndexType)
          return;
        mesh.FaceNormals.ComputeFaceNormals();
        normals[i] = new Vector3d(mesh.FaceNormals[objref.GeometryComponentIndex.Index]);
      }
      AngleBetweenDegrees = RhinoMath.ToDegrees(Vector3d.VectorAngle(normals[0], normals[1]));
    }

    /// <summary>Selects the connected faces of each mesh as sub-objects.</summary>
    public Result SelectResultsInDoc()
    {
      var rc = Result.Nothing;
      foreach (var set in m_meshes)
        rc = ExtractMeshFacesByEdgeLengthCommand.SelectMeshFaces(m_doc, new ObjRef(m_doc, set.m_id), m_found[set.m_id]);
      return rc;
    }

    /// <summary>
    /// Border mode adds the outline of the faces as curves; the other modes take the faces out of
    /// each mesh into a new one (a copy with CopyFaces), mesh parts one mesh per part unless joined.
    /// </summary>
    public Result AddResultsToDoc()
    {
      var rc = Result.Nothing;
      foreach (var set in m_meshes)
      {
        var objref = new ObjRef(m_doc, set.m_id);
        if (CommandMode.Border == Mode)
        {
          var attribs = objref.Object().IsReference ? m_doc.CreateDefaultAttributes() : objref.Object().Attributes;
          rc = ExtractMeshFacesByDraftAngleViewModel.AddDisplayLinesToDoc(attribs, m_doc, m_hilights[set.m_id], true);
        }
        else
          rc = ExtractMeshFacesByEdgeLengthCommand.ExtractMeshFaces(m_doc, objref, m_found[set.m_id], Mode, MeshParts && !m_join_output);
      }
      return rc;
    }
  }
}
