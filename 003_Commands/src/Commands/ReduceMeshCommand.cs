using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands
{
  public class ReduceMeshCommand : Rhino.Commands.Command
  {
    // Toggles the appearance of the reduced result in the preview on the main window
    internal enum ReduceMeshPreviewDisplayType : int
    {
      Wireframe,
      Shaded,
      ShadedWithWires,
      GhostedOverOriginal,
    }

    /// <summary>
    /// The number of display types, used to clamp the stored setting to a valid one.
    /// </summary>
    private static readonly int PreviewDisplayTypeCount = Enum.GetValues(typeof(ReduceMeshPreviewDisplayType)).Length;

    public ReduceMeshCommand()
    {
      ObjectSelection = new List<ObjRef>();
      m_show_locked = true;
    }

    internal static ComponentSelectionStack lockedComponentsRef;

    public override string EnglishName => LOC.COMMANDNAME("ReduceMesh");

    private List<ObjRef> ObjectSelection { get; set; }

    private const int ACCURACY_DEFAULT = 10;
    private const double CREASE_ANGLE_DEGREES_DEFAULT = 30.0;
    private const double REDUCTION_PERCENT_DEFAULT = 50.0;

    // A grid detection BFS can span the entire mesh, so it is skipped for very large meshes,
    // where the grid toggle is offered without it
    private const int GRID_DETECTION_FACE_LIMIT = 200000;
    private const double PREVIEW_RECOMPUTE_DELAY_SECONDS = 0.4;
    private const string PREVIEW_DISPLAY_TYPE_SETTING = "PreviewDisplayType";

    private int m_accuracy = ACCURACY_DEFAULT;
    private double m_crease_angle_degrees = CREASE_ANGLE_DEGREES_DEFAULT;
    private double m_reduction_percent = REDUCTION_PERCENT_DEFAULT;
    private bool m_planar_only;
    private int m_radio_button_checked;
    private bool m_show_locked;
    private bool m_crease_corners_only;
    private bool m_keep_grid;
    private bool m_keep_quads = true;

    private static double FractionToPercent(int subPart, int total)
    {
      // Clamped to 0 to 100. 250 of 1000 gives 25, and a part larger than the total gives 100. A
      // total of zero gives NaN or an infinity through the division; infinity clamps, and NaN
      // reaches the caller.
      return Math.Max(Math.Min(100.0 * (subPart / (double)total), 100.0), 0.0);
    }

    private static int PercentMultiply(double percent, int total)
    {
      // Rounds half to even. 50 percent of 7 is 4, but 50 percent of 5 is 2.
      return (int)Math.Round((percent / 100.0) * total);
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      using (var go = new GetObject())
      {
        go.SetCommandPrompt(Localization.LocalizeString("Select meshes", 137));
        go.GeometryFilter = ObjectType.Mesh;
        go.GetMultiple(1, 0);
        ObjectSelection.Clear();
        if (go.Result() == GetResult.Object && go.ObjectCount >= 1)
        {
          for (int i = 0; i < go.ObjectCount; ++i)
          {
            var objRef = go.Object(i);
            if (null == objRef.Mesh())
              return Result.Failure;
            ObjectSelection.Add(objRef);
          }
        }
        else if (go.Result() == GetResult.Cancel || go.Result() == GetResult.Nothing)
        {
          return Result.Cancel;
        }
        else
        {
          RhinoApp.WriteLine(Localization.LocalizeString("At least one mesh is required.", 138));
          return Result.Cancel;
        }
      }

      int total_face_count = 0;
      foreach (var objRef in ObjectSelection)
      {
        var mesh = objRef.Mesh();
        if (null != mesh)
          total_face_count += mesh.Faces.TriangleCount + mesh.Faces.QuadCount * 2;
      }

      bool bDisplayDialog = mode == RunMode.Interactive;
      var meshArray = new RhinoList<Mesh>();
      var objects = new List<ObjRef>();
      // Remembers the current selection to restore it after the dialog, which clears it while
      // points are picked.
      foreach(var obj in doc.Objects.GetSelectedObjects(false, false))
      {
        objects.Add(new ObjRef(obj));
      }

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      m_reduction_percent = REDUCTION_PERCENT_DEFAULT;
      // m_reduction_percent is reset to its default on every run, while the other options keep the
      // values from the last run of this command instance.
      var rc = CallUi(doc, meshArray, total_face_count, ref m_reduction_percent, ref m_planar_only, ref m_accuracy, ref m_radio_button_checked, ref m_show_locked, ref m_crease_angle_degrees, ref m_crease_corners_only, ref m_keep_grid, ref m_keep_quads, bDisplayDialog);
      doc.Objects.UnselectAll();
      doc.Objects.Select(objects, true);

      foreach(var objref in ObjectSelection)
      {
        // Check that the object is still in the RhinoDoc to avoid crashes when an object is deleted while the Reduce Mesh dialog (and corresponding preview) are through being used
        RhinoObject rhObject = objref.Object();
        if (null == rhObject)
          return Result.Failure;
        // Any selected mesh left hidden is shown again before the result is used.
        if(rhObject.IsHidden)
          doc.Objects.Show(rhObject, false);
      }
      if (rc != Result.Success)
      {
        doc.Views.Redraw();
        return Result.Failure;
      }
      // meshArray holds one entry per selected object, in the same order, so index i replaces
      // ObjectSelection[i]. Null entries leave that object unchanged.
      for (int i = 0; i < meshArray.Count; i++)
      {
        var mesh = meshArray[i];
        if (null != mesh)
          doc.Objects.Replace(ObjectSelection[i], mesh);
      }

      meshArray.Clear();
      doc.Views.Redraw();
      return Result.Success;
    }

    public Result CallUi(RhinoDoc doc, RhinoList<Mesh> meshArray, int faceCount, ref double reducePercent, ref bool planarOnly, ref int accuracy, ref int radioButtonChecked, ref bool showLocked, ref double creaseAngleDegrees, ref bool creaseCornersOnly, ref bool keepGrid, ref bool keepQuads, bool displayDialog)
    {
      if (displayDialog)
      {
        // The stored display type is clamped to the values the enum defines, so the cast below is
        // always a valid member.
        int previewDisplayType = Settings.GetInteger(PREVIEW_DISPLAY_TYPE_SETTING, (int)ReduceMeshPreviewDisplayType.Wireframe, 0, PreviewDisplayTypeCount - 1);
        // The dialog always starts at the default accuracy, not at the last value entered on the
        // command line.
        var dialog = new ReduceMeshDialog(doc, this.ObjectSelection, meshArray, faceCount, reducePercent, planarOnly, ACCURACY_DEFAULT, radioButtonChecked, showLocked, creaseAngleDegrees, creaseCornersOnly, keepGrid, keepQuads, (ReduceMeshPreviewDisplayType)previewDisplayType);
        bool bAccept = dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
        // Saved even when the dialog is cancelled, so the display choice carries over to the next
        // run.
        Settings.SetInteger(PREVIEW_DISPLAY_TYPE_SETTING, (int)dialog.PreviewDisplayType);
        if (!bAccept)
          return Result.Cancel;
        reducePercent = dialog.ReducePercent;
        planarOnly = dialog.PlanarOnly;
        radioButtonChecked = dialog.RadioButtonChecked;
        showLocked = dialog.ShowLocked;
        creaseAngleDegrees = dialog.CreaseAngleDegrees;
        creaseCornersOnly = dialog.CreaseCornersOnly;
        keepGrid = dialog.KeepGrid;
        keepQuads = dialog.KeepQuads;
      }
      else
      {
        var lockedComponentStack = new ComponentSelectionStack();
        if (!AskForOptions(doc, this.ObjectSelection, lockedComponentStack, faceCount, ref reducePercent, ref planarOnly, ref accuracy, ref creaseAngleDegrees, ref creaseCornersOnly, ref keepGrid, ref keepQuads))
          return Result.Cancel;
        if (!ReduceMeshFunction(doc, this.ObjectSelection, lockedComponentStack, meshArray, reducePercent, planarOnly, accuracy, keepGrid, keepQuads, false, false, null))
          return Result.Failure;
      }
      return Result.Success;
    }


    // A List<> of ComponentIndexes would suffice. However, to allow for efficient edits
    // in the UI at every selection stage, a dictionary with (key = MeshObject Guid, value = List<ComponentIndex>) is used. 
    // In most cases the Current() dictionary, will only have a key and non-empty value, regardless of how many meshes are selected by the user.
    internal class ComponentSelection : Dictionary<Guid, List<ComponentIndex>>
    {
      /// <summary>
      /// Adds a component only once per object. Duplicates are matched on index and type.
      /// </summary>
      public void Add(Guid uuid, ComponentIndex ci)
      {
        List<ComponentIndex> list = GetList(uuid);
        int found_index = FindIndex(list, ci);
        if (-1 == found_index)
          list.Add(ci);
      }

      public void Remove(Guid uuid, ComponentIndex ci)
      {
        List<ComponentIndex> list = GetList(uuid, false);
        list?.Remove(ci);
      }

      // bCreateIfNotFound
      //  true: Creates the list if it isn't already in the dictionary.
      //  false: Returns null if the list is not already in the dictionary.
      public List<ComponentIndex> GetList(Guid uuid, bool bCreateIfNotFound = true)
      {
        List<ComponentIndex> list = null;
        if (false == ContainsKey(uuid))
        {
          if (bCreateIfNotFound)
          {
            list = new List<ComponentIndex>();
            base.Add(uuid, list);
          }
        }
        else
        {
          list = this[uuid];
        }
        return list;
      }

      private static int FindIndex(List<ComponentIndex> list, ComponentIndex ci)
      {
        if(null == list)
          return -1;
        return list.FindIndex(x => x.Index == ci.Index && x.ComponentIndexType == ci.ComponentIndexType);
      }

      public ComponentSelection DeepClone()
      {
        var ret = new ComponentSelection();
        foreach(var kvp in this)
        {
          ret.GetList(kvp.Key);
          foreach(var ci in kvp.Value)
          {
            ret.Add(kvp.Key, ci);
          }
        }
        return ret;
      }

      /// <summary>
      /// Compares as sets for each object id. Both must have the same keys, and each list must hold
      /// the same components in any order. An object with an empty list still counts as a key.
      /// </summary>
      public bool Equals(ComponentSelection other)
      {
        if(other == null)
          return false;

        foreach (var kvp in this)
        {
          if (!other.ContainsKey(kvp.Key))
            return false;
        }

        foreach (var kvp in other)
        {
          if (!ContainsKey(kvp.Key))
            return false;
        }

        foreach(var kvp in this)
        {
          List<ComponentIndex> KeyListOther = other[kvp.Key];
          List<ComponentIndex> KeyList = kvp.Value;
          foreach(ComponentIndex ci in KeyList)
          {
            if (!KeyListOther.Contains(ci))
              return false;
          }
          foreach (ComponentIndex ci in KeyListOther)
          {
            if (!KeyList.Contains(ci))
              return false;
          }
        }
        return true;
      }
    }

    /// <summary>
    /// Each Push saves a copy of the current lock set, so Undo can bring back the set from before
    /// the last change. The current set itself is never on the stack.
    /// </summary>
    internal class ComponentSelectionStack
    {
      private Stack<ComponentSelection> m_stack;
      private ComponentSelection m_current;
      public ComponentSelectionStack()
      {
        m_stack = new Stack<ComponentSelection>();
        m_current = new ComponentSelection();
      }

      public void Add(Guid uuid, ComponentIndex ci)
      {
        m_current.Add(uuid, ci);
      }

      public void Remove(Guid uuid, ComponentIndex ci)
      {
        m_current.Remove(uuid, ci);
      }

      public void Push()
      {
        // Saves a copy of the current set before a change, so Pop brings back exactly the set from
        // before it.
        var selection = m_current.DeepClone();
        m_stack.Push(selection);
      }

      public void Pop()
      {
        // Pop on an empty stack leaves the current set as it is.
        if (0 < m_stack.Count)
          m_current = m_stack.Pop();
      }

      public List<ComponentIndex> Current(Guid uuid)
      {
        // Never returns null. An object with no locks gives a new empty list.
        return m_current.GetList(uuid, false) ?? new List<ComponentIndex>();
      }

      public ComponentSelection Current()
      {
        return m_current;
      }

    }

    internal static void AddLockedMeshPoints(RhinoDoc doc, ComponentSelectionStack lockedComponents)
    {
      var selection = new List<ObjRef>();
      foreach (var obj in doc.Objects.GetSelectedObjects(false, false))
      {
        selection.Add(new ObjRef(obj));
      }

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      using (var go = new GetObject())
      {
        go.SetCommandPrompt(Localization.LocalizeString("Select mesh points to lock", 983));
        int brush_index = -1;
        go.GeometryFilter = ObjectType.MeshVertex;
        bool bHasOption = true;
        while (bHasOption)
        {
          var get_rc = go.GetMultiple(0, 0);
          if (get_rc == GetResult.Cancel)
            return;
          if (get_rc == GetResult.Nothing)
          {
            bHasOption = false;
            continue;
          }
          if (get_rc == GetResult.Option)
          {
            var opt = go.Option();
            if (null == opt)
              return;

            if (brush_index == opt.Index)
            {
              RhinoApp.RunScript("_SelBrush", true);
            }
            continue;
          }
          bHasOption = false;
        }

        if (0 < go.ObjectCount)
        {
          // Pushed only when something was picked, so one Undo removes one whole pick.
          lockedComponents.Push();
          for (int i = 0; i < go.ObjectCount; i++)
          {
            var objref = go.Object(i);
            if (objref.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.MeshTopologyVertex)
            { 
              lockedComponents.Add(objref.ObjectId, new ComponentIndex(objref.GeometryComponentIndex.ComponentIndexType, objref.GeometryComponentIndex.Index));
            }
            else if (objref.GeometryComponentIndex.ComponentIndexType == ComponentIndexType.MeshVertex)
            {
              var rhino_object = objref.Object();
              if (null != rhino_object)
              {
                MeshObject meshRef = objref.Object() as MeshObject;
                if (null != meshRef)
                {
                  MeshTopologyVertexList topvs = meshRef.MeshGeometry.TopologyVertices;
                  if (null != topvs)
                  { 
                    // A picked mesh vertex is stored as its topology vertex, so coincident
                    // vertices share one lock and the lock matches what is drawn and checked.
                    int ti = meshRef.MeshGeometry.TopologyVertices.TopologyVertexIndex(objref.GeometryComponentIndex.Index);
                    if (0 <= ti && ti < topvs.Count)
                    {
                      lockedComponents.Add(objref.ObjectId, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, ti));
                    }
                  }
                }
              }
            }
          }
        }

      }
      doc.Objects.UnselectAll();
      doc.Objects.Select(selection);
      doc.Views.Redraw();

      RhinoApp.SetCommandPromptMessage("");
    }

    internal static bool RemoveLockedMeshPointsGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
    {
      // Without a lock set, every point can be picked.
      if (lockedComponentsRef == null)
        return true;

      var currentSelection = lockedComponentsRef.Current(rhObject.Attributes.ObjectId);

      // Restricts unlocking to points that are locked on that object.
      return currentSelection.Contains(componentIndex);
    }

    internal static void RemoveLockedMeshPoints(RhinoDoc doc, ComponentSelectionStack lockedComponents)
    {
      var selection = new List<ObjRef>();
      foreach (var obj in doc.Objects.GetSelectedObjects(false, false))
      {
        selection.Add(new ObjRef(obj));
      }

      doc.Objects.UnselectAll();
      doc.Views.Redraw();


      using (GetObject go = new GetObject())
      {
        // Stored in a static field because the custom geometry filter is a static method and reads
        // the lock set from there.
        lockedComponentsRef = lockedComponents;
        go.SetCommandPrompt(Localization.LocalizeString("Select mesh points to unlock", 984));
        go.GeometryFilter = ObjectType.MeshVertex;
        go.SetCustomGeometryFilter(ReduceMeshCommand.RemoveLockedMeshPointsGeometryFilter);
        go.GetMultiple(0, 0);
        if (0 < go.ObjectCount)
        {
          lockedComponents.Push();
          for (int i = 0; i < go.ObjectCount; i++)
          {
            var objref = go.Object(i);
            lockedComponents.Remove(objref.ObjectId, new ComponentIndex(objref.GeometryComponentIndex.ComponentIndexType, objref.GeometryComponentIndex.Index));
          }
        }

      }
      doc.Objects.UnselectAll();
      doc.Objects.Select(selection);
      doc.Views.Redraw();

      RhinoApp.SetCommandPromptMessage("");
    }

    

    internal static void LockAllNakedEdgeMeshPoints(RhinoDoc doc, IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponents)
    {
      // The whole naked edge set is one frame on the lock stack, so a single Undo removes it.
      lockedComponents.Push();

      foreach (var objref in objectSelection)
      { 
        // Check that the object is still in the RhinoDoc to avoid crashes when an object is deleted while the Reduce Mesh dialog (and corresponding preview) are through being used
        Guid uuid = objref.ObjectId;
        RhinoObject rhObject = doc.Objects.Find(uuid);
        if (null == rhObject)
          continue;


        MeshObject selected_mesh = rhObject as MeshObject;
        if (null == selected_mesh)
          continue;


        MeshTopologyEdgeList topoedges = selected_mesh.MeshGeometry.TopologyEdges;
        for(int i = 0; i < topoedges.Count; i++)
        {
          int[] connected_faces = topoedges.GetConnectedFaces(i);
          // An edge with exactly one face is on an open rim, and both of its ends are locked.
          if (1 == connected_faces.Length)
          {
            IndexPair ip = topoedges.GetTopologyVertices(i);
            lockedComponents.Add(uuid, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, ip.I));
            lockedComponents.Add(uuid, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, ip.J));
          }
        }
      }
      doc.Views.Redraw();
    }

    internal static void LockCreaseMeshPoints(RhinoDoc doc, IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponents, double creaseAngleRadians, bool cornersOnly)
    {
      double cosCreaseAngle = Math.Cos(creaseAngleRadians);

      // Each new crease is recorded in its own frame on the lock stack, so that Undo pops away exactly
      // the creases that were added, both when cornersOnly is changed and when the angle is changed
      lockedComponents.Push();

      foreach (var objref in objectSelection)
      {
        Guid uuid = objref.ObjectId;
        MeshObject mesh_object = doc.Objects.Find(uuid) as MeshObject;
        if (null == mesh_object)
          continue; // Skip deleted objects and non-mesh objects

        Mesh mesh = mesh_object.MeshGeometry;
        // Uses a copy with fresh face normals when the mesh's normals don't match its faces, so
        // the document mesh is left as it is.
        if (mesh.FaceNormals.Count != mesh.Faces.Count)
        {
          mesh = mesh.DuplicateMesh();
          mesh.FaceNormals.ComputeFaceNormals();
        }

        var topologyedges = mesh.TopologyEdges;
        var topologyverts = mesh.TopologyVertices;
        int topvcount = topologyverts.Count;

        // The crease's valence, and its neighbors when there are exactly two creases meeting there
        int[] creasevalence = cornersOnly ? new int[topvcount] : null;
        int[] creaseneighbor0 = cornersOnly ? new int[topvcount] : null;
        int[] creaseneighbor1 = cornersOnly ? new int[topvcount] : null;

        for (int i = 0; i < topologyedges.Count; i++)
        {
          int[] connected_faces = topologyedges.GetConnectedFaces(i);
          // Only edges between exactly two faces can be creases, so rims and non-manifold edges
          // are skipped.
          if (2 != connected_faces.Length)
            continue;

          Vector3d normal0 = (Vector3d)mesh.FaceNormals[connected_faces[0]];
          Vector3d normal1 = (Vector3d)mesh.FaceNormals[connected_faces[1]];
          if (!normal0.Unitize() || !normal1.Unitize())
            continue;
          // The normals are unit vectors, so their dot product is the cosine of the angle between
          // them. With 30 degrees, faces that turn by more than about 0.866 in cosine form a
          // crease.
          if (normal0 * normal1 >= cosCreaseAngle)
            continue; // An edge meeting at a small enough angle is not a crease

          IndexPair ip = topologyedges.GetTopologyVertices(i);
          if (!cornersOnly)
          {
            lockedComponents.Add(uuid, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, ip.I));
            lockedComponents.Add(uuid, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, ip.J));
          }
          else
          {
            RecordCreaseNeighbor(creasevalence, creaseneighbor0, creaseneighbor1, ip.I, ip.J);
            RecordCreaseNeighbor(creasevalence, creaseneighbor0, creaseneighbor1, ip.J, ip.I);
          }
        }

        if (!cornersOnly)
          continue;

        // Only ends, branches and turns of a crease are locked, so that the parts between them may
        // still be simplified along the crease's length. A valence of two means two creases meet
        // there, and they are locked only when they do not pass straight through
        for (int vi = 0; vi < topvcount; vi++)
        {
          int valence = creasevalence[vi];
          if (0 == valence)
            continue; // Not on a crease

          if (2 == valence && !CreaseTurns(mesh, topologyverts, vi, creaseneighbor0[vi], creaseneighbor1[vi], cosCreaseAngle))
            continue; // Passes straight through, so may still be simplified

          lockedComponents.Add(uuid, new ComponentIndex(ComponentIndexType.MeshTopologyVertex, vi));
        }
      }
      doc.Views.Redraw();
    }

    // Records a crease edge's other end point as a neighbor of vi, increasing that point's
    // valence. Only the first two are needed, since three or more creases meeting means a junction
    private static void RecordCreaseNeighbor(int[] creaseValence, int[] creaseNeighbor0, int[] creaseNeighbor1, int vi, int neighbor)
    {
      // The first two neighbours are kept; any more only raise the valence.
      if (creaseValence[vi] == 0)
        creaseNeighbor0[vi] = neighbor;
      else if (1 == creaseValence[vi])
        creaseNeighbor1[vi] = neighbor;
      creaseValence[vi]++;
    }

    // True when vi's two crease neighbors are not close enough to opposite one another for the
    // crease to pass straight through vi
    private static bool CreaseTurns(Mesh mesh, MeshTopologyVertexList topvlist, int vi, int neighbor0, int neighbor1, double cosCreaseAngle)
    {
      Point3d p = TopologyVertexPoint(mesh, topvlist, vi);
      Vector3d v0 = TopologyVertexPoint(mesh, topvlist, neighbor0) - p;
      Vector3d v1 = TopologyVertexPoint(mesh, topvlist, neighbor1) - p;
      if (!p.IsValid || !v0.IsValid || !v1.IsValid)
        return true; // Lock the point when the geometry cannot be compared
      if (!v0.Unitize() || !v1.Unitize())
        return true;
      // Neighbours that lie straight across from each other give a dot product of -1. With a 30
      // degree crease angle, the point counts as a turn when the two crease edges are less than
      // 150 degrees apart.
      return (v0 * v1) > -cosCreaseAngle;
    }

    private static Point3d TopologyVertexPoint(Mesh mesh, MeshTopologyVertexList topvlist, int topologyVertexIndex)
    {
      int[] vi_list = topvlist.MeshVertexIndices(topologyVertexIndex);
      if (null == vi_list || 0 == vi_list.Length)
        return Point3d.Unset;
      // Coincident mesh vertices share one point, so the first one stands for the topology vertex.
      return mesh.Vertices.Point3dAt(vi_list[0]);
    }

    private static bool AskForLockingOptions(RhinoDoc doc, IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponents, ref double creaseAngleDegrees, ref bool creaseCornersOnly)
    {
      // The crease angle is limited to 0 to 180 degrees, the same range the dialog allows.
      var optAngle = new OptionDouble(creaseAngleDegrees, 0.0, 180.0);
      var optCorners = new OptionToggle(creaseCornersOnly, Localization.LocalizeCommandOptionValue("No", 1442), Localization.LocalizeCommandOptionValue("Yes", 1443));

      var gs = new GetString();
      gs.SetCommandPrompt(Localization.LocalizeString("Locked mesh points", 985));
      int iAdd = gs.AddOption(Localization.LocalizeCommandOptionName("Add", 992));
      int iRemove = gs.AddOption(Localization.LocalizeCommandOptionName("Remove", 993));
      int iUndo = gs.AddOption(Localization.LocalizeCommandOptionName("Undo", 994));
      int iAddAllNaked = gs.AddOption(Localization.LocalizeCommandOptionName("AddAllNaked", 995));
      int iAddCreases = gs.AddOption(Localization.LocalizeCommandOptionName("AddCreases", 1437));
      int iOptAngle = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("CreaseAngle", 1438), ref optAngle, Localization.LocalizeString("Crease angle in degrees", 182));
      int iOptCorners = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("CreaseCorners", 1439), ref optCorners);

      gs.AcceptNothing(true);
      gs.AcceptString(false);
      bool bHasOption = true;
      while (bHasOption)
      {
        var get_rc = gs.Get();
        if (get_rc == GetResult.Cancel)
          return false;
        if (get_rc == GetResult.Nothing)
        {
          bHasOption = false;
          continue;
        }
        if (get_rc == GetResult.Option)
        {
          var opt = gs.Option();
          if (null == opt)
            return false;

          int id = opt.Index;
          if (iAdd == id)
          {
            AddLockedMeshPoints(doc, lockedComponents);
          }
          else if (iRemove == id)
          {
            RemoveLockedMeshPoints(doc, lockedComponents);
          }
          else if (iAddAllNaked == id)
          {
            LockAllNakedEdgeMeshPoints(doc, objectSelection, lockedComponents);
          }
          else if (iAddCreases == id)
          {
            // The current angle and corner settings are read at the moment creases are added,
            // since the option toggles alone don't change the locks.
            creaseAngleDegrees = optAngle.CurrentValue;
            creaseCornersOnly = optCorners.CurrentValue;
            LockCreaseMeshPoints(doc, objectSelection, lockedComponents, RhinoMath.ToRadians(creaseAngleDegrees), creaseCornersOnly);
          }
          else if (iOptAngle == id)
          {
            creaseAngleDegrees = optAngle.CurrentValue;
          }
          else if (iOptCorners == id)
          {
            creaseCornersOnly = optCorners.CurrentValue;
          }
          else if (iUndo == id)
          {
            lockedComponents.Pop();
            doc.Views.Redraw();
          }
          
          continue;
        }
        Rhino.RhinoApp.WriteLine(Localization.LocalizeString("Invalid option", 140));
      }
      return true;
    }

    private static bool AskForOptions(RhinoDoc doc, IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponents, int originalTotalFaceCount, ref double faceReducePercentage, ref bool planarOnly, ref int accuracy, ref double creaseAngleDegrees, ref bool creaseCornersOnly, ref bool keepGrid, ref bool keepQuads)
    {
      int totalFaceCount = originalTotalFaceCount;
      bool bAskForOptions = true;
      // The new face count ranges from 1 to the starting count, counted in triangles.
      OptionInteger optTotalFaceCount = new OptionInteger(totalFaceCount, 1, originalTotalFaceCount);
      OptionDouble optReducePercent = new OptionDouble(0.0, 0.0, 100.0);
      OptionInteger optAccuracy = new OptionInteger(accuracy, 1, ACCURACY_DEFAULT);
      var optKeepGrid = new OptionToggle(keepGrid, Localization.LocalizeCommandOptionValue("No", 1444), Localization.LocalizeCommandOptionValue("Yes", 1445));
      var optKeepQuads = new OptionToggle(keepQuads, Localization.LocalizeCommandOptionValue("No", 1446), Localization.LocalizeCommandOptionValue("Yes", 1447));

      while (bAskForOptions)
      {
        GetString gs = new GetString();
        gs.SetCommandPrompt(Localization.LocalizeString("Choose mesh reduction option", 139));
        int iTotalFaceCount = gs.AddOptionInteger(Localization.LocalizeCommandOptionName("NewFaceCount", 996), ref optTotalFaceCount);
        int iReducePercent = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("ReductionPercentage", 687), ref optReducePercent);
        int iPlanarOnly = gs.AddOption(Localization.LocalizeCommandOptionName("PlanarOnly", 688));
        int iOptAccuracy = gs.AddOptionInteger(Localization.LocalizeCommandOptionName("Accuracy", 689), ref optAccuracy, Localization.LocalizeString("Accuracy (1=fast, 10=accurate)", 686));
        int iOptKeepGrid = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("KeepGrid", 1440), ref optKeepGrid);
        int iOptKeepQuads = gs.AddOptionToggle(Localization.LocalizeCommandOptionName("KeepQuads", 1441), ref optKeepQuads);
        int iLockMeshPoints = gs.AddOption(Localization.LocalizeCommandOptionName("LockMeshPoints", 997));
        gs.AcceptNothing(true);
        gs.AcceptString(false);
        bool bHasOption = true;
        while (bHasOption)
        {
          GetResult get_rc = gs.Get();
          if (get_rc == GetResult.Cancel)
            return false;
          if (get_rc == GetResult.Nothing)
          {
            bAskForOptions = false;
            bHasOption = false;
            continue;
          }
          if (get_rc == GetResult.Option)
          {
            CommandLineOption opt = gs.Option();
            if (null == opt)
              return false;

            int id = opt.Index;
            if (iPlanarOnly == id)
            {
              // Choosing PlanarOnly ends the prompt at once and reduces with the other options as
              // they are.
              planarOnly = true;
              bAskForOptions = false;
              bHasOption = false;
              continue;
            }

            if (iTotalFaceCount == id)
            {
              // A count of 250 out of 1000 means a 75 percent reduction.
              faceReducePercentage = 100.0 - FractionToPercent(optTotalFaceCount.CurrentValue, originalTotalFaceCount);
              optReducePercent.CurrentValue = faceReducePercentage;
              bHasOption = false;
              continue;
            }

            if (iReducePercent == id)
            {
              totalFaceCount = originalTotalFaceCount - PercentMultiply(optReducePercent.CurrentValue, originalTotalFaceCount);
              // Reducing by 100 percent would leave no faces. The count is held at 1 and the
              // percent set to match, so 1000 faces give 99.9 percent.
              if (0 == totalFaceCount)
              {
                totalFaceCount = 1;
                optReducePercent.CurrentValue = 100.0 - FractionToPercent(totalFaceCount, originalTotalFaceCount);
              }
              faceReducePercentage = optReducePercent.CurrentValue;
              optTotalFaceCount.CurrentValue = totalFaceCount;
              bHasOption = false;
              continue;
            }

            if (iOptAccuracy == id)
            {
              accuracy = optAccuracy.CurrentValue;
              bHasOption = false;
              continue;
            }

            if (iOptKeepGrid == id)
            {
              keepGrid = optKeepGrid.CurrentValue;
              bHasOption = false;
              continue;
            }

            if (iOptKeepQuads == id)
            {
              keepQuads = optKeepQuads.CurrentValue;
              bHasOption = false;
              continue;
            }

            if (iLockMeshPoints == id)
            {
              if (!AskForLockingOptions(doc, objectSelection, lockedComponents, ref creaseAngleDegrees, ref creaseCornersOnly))
                return false;
              bHasOption = false;
              continue;
            }
            continue;
          }
          Rhino.RhinoApp.WriteLine(Localization.LocalizeString("Invalid option", 140));
        }
      }
      return true;
    }

    /// <summary>
    /// Produces a drawable Mesh preview on the main window and on the reduced mesh dialog
    /// </summary>
    /// <param name="doc"></param>
    /// <param name="reducePercent"></param>
    /// <param name="objectSelection">real mesh objects in the Rhino document</param>
    /// <param name="meshList">drawable meshes that are generated in this function and used to calculate the total drawn face count</param>
    /// <param name="display">if true, the function will draw on the viewport it is dispalyed on (this function has been called by the typical interactive command)</param>
    /// <param name="displayDialog">if true, the function will draw on the reduce mesh dialog (this function has been called by the ReducedMeshDialog ui)</param>
    /// <returns>True on success, False on MeshReduce function failure</returns>
    private static bool ReduceMeshFunction(RhinoDoc doc, IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponentStack, RhinoList<Mesh> meshList, double reducePercent, bool planarOnly, int accuracy, bool keepGrid, bool keepQuads, bool display, bool displayDialog, CancellationTokenSource cancelTokenSource, ProgressBar dialogProgressBar = null)
    {
      // Parameter Null Checks
      if(null == objectSelection)
        return false;
      if(null == lockedComponentStack)
        return false;
      if (null == meshList)
        return false;

      // The mesh reduction runs on a background thread so the UI thread stays responsive, and so the mesh reduction
      // thread can receive events sent from the UI thread (e.g. the Cancel button click).
      CancellationToken cancellationToken = null == cancelTokenSource ? CancellationToken.None : cancelTokenSource.Token;

      int object_count = objectSelection.Count;
      meshList.Clear();
      meshList.Capacity = object_count;

      int total_face_count = 0;
      foreach (var objRef in objectSelection)
      {
        total_face_count += objRef.Mesh().Faces.TriangleCount + objRef.Mesh().Faces.QuadCount * 2;
      }

      // Counted in triangles, a quad counting as two. 10 quads and 4 triangles make 24.
      int desired_face_count = (int)Math.Round(total_face_count * (100.0 - reducePercent) / 100.0);

      // The portable API reports progress in the 0.0-1.0 range.
      var object_progress_reporter = new ReduceMeshProgressReporter{
        DocSerialNumber = doc.RuntimeSerialNumber, DialogProgressBar = dialogProgressBar,
        ObjectCount = object_count, OriginalTotalFaceCount = total_face_count,
        TotalDesiredFaceCount = desired_face_count, PlanarOnly = planarOnly
      };

      int cumulative_faces_reduced_so_far = 0;

      object_progress_reporter.Begin();

      try
      { for (int i = 0; i < object_count; ++i)
        {
          // meshList gets exactly one entry per selected object, in order, with null for a mesh
          // that was not reduced. RunCommand and the preview conduit both rely on index i matching
          // objectSelection[i].
          Mesh mesh_source_copy = objectSelection[i].Mesh();
          Mesh mesh_reduced = mesh_source_copy.DuplicateMesh();
          // Locks are looked up by the object id, so they apply only to the object they were
          // picked on.
          var locked_components_list = lockedComponentStack.Current(objectSelection[i].ObjectId) ?? new List<ComponentIndex>();

          // With 'Keep grid', a mesh of quads that forms a regular open grid is reduced
          // by dropping whole rows and columns, so that the result stays a grid of quads
          if (keepGrid && !planarOnly)
          {
            int source_face_count = mesh_source_copy.Faces.TriangleCount + 2 * mesh_source_copy.Faces.QuadCount;
            // Targets are counted in triangles, so halving gives quads. 100 triangles at 50
            // percent gives a target of 25 quads, and the target is never below 1.
            int grid_quad_target = Math.Max(1, PercentMultiply(100.0 - reducePercent, source_face_count) / 2);
            if (TryReduceQuadGrid(mesh_reduced, grid_quad_target, locked_components_list, out Mesh grid_result))
            { 
              meshList.Add(grid_result);
              // The running total counts the faces of each result, in triangles. A mesh that was
              // not reduced adds its own count, so the total is the face count after the command.
              cumulative_faces_reduced_so_far += 2 * grid_result.Faces.QuadCount + grid_result.Faces.TriangleCount;
              continue;
            }
            // Otherwise the mesh is reduced with edge collapses
          }

          // Cull degenerate faces
          int culled_face_count = mesh_reduced.Faces.CullDegenerateFaces();
          // Convert all quads to triangles
          if( ! mesh_reduced.Faces.ConvertQuadsToTriangles())
          {
            meshList.Add(null);
            continue;
          }

          int culled_triangle_count = mesh_reduced.Faces.CullDegenerateFaces();

          // Remember the source quad of every face as Face Tags that survive the reduction. Only when
          // neither cull changed the faces at all, as then the tags account for every face
          int[] source_face_tags = keepQuads && 0 == culled_face_count && 0 == culled_triangle_count
            ? SourceFaceTags(mesh_source_copy, mesh_reduced)
            : System.Array.Empty<int>();

          // Reduce faces
          int current_face_count = mesh_reduced.Faces.Count;
          // Counted on the triangulated mesh. 7 triangles at 50 percent gives Math.Round(3.5) = 4.
          int desired_poly_count = PercentMultiply(100.0 - reducePercent, current_face_count);

          // Mesh won't convert to be reduced if the target count is zero, clamp it to a minimum value of 1
          desired_poly_count = Math.Max(1, desired_poly_count);

          // Progress reporting for the async portable API
          object_progress_reporter.CurrentObjectIndex = i;
          object_progress_reporter.CurrentObjectFaceCount = current_face_count;
          object_progress_reporter.CurrentObjectDesiredFaceCount = desired_poly_count;

          string status_message;
          if (object_count > 1)
            status_message = string.Format(CultureInfo.InvariantCulture.NumberFormat, Localization.LocalizeString("Preparing mesh reduction (Mesh {0} of {1})", 144), i + 1, object_count);
          else
            status_message = string.Format(CultureInfo.InvariantCulture.NumberFormat, Localization.LocalizeString("Preparing mesh reduction.", 145));
          RhinoApp.SetCommandPrompt(status_message);
          RhinoApp.RefreshScreen();

          var parameters = new ReduceMeshParameters
          {
            DesiredPolygonCount = desired_poly_count,
            AllowDistortion = !planarOnly,
            Accuracy = accuracy,
            NormalizeMeshSize = false,
            CancelToken = cancellationToken,
            ProgressReporter = object_progress_reporter,
            LockedComponents = locked_components_list.ToArray(),
            FaceTags = source_face_tags
          };

          if (MeshReductionThread.Reduce(doc, mesh_reduced, parameters) && mesh_reduced.IsValid)
          {
            cumulative_faces_reduced_so_far += mesh_reduced.Faces.Count;

            int post_reduction_face_count = mesh_reduced.Faces.Count;
            int faces_reduced = current_face_count - post_reduction_face_count;

            // Give back the source quads the reduction did not work on, as quads. The Face Tags are
            // trusted only if the reduction returned one for every face
            int[] final_face_tags = parameters.FaceTags;
            // The tags are used only when the reduction left one for every face, so each tag can
            // be matched to its face by index.
            if (source_face_tags.Length > 0 && null != final_face_tags && final_face_tags.Length == mesh_reduced.Faces.Count)
              RestoreUntouchedQuads(mesh_reduced, final_face_tags, mesh_source_copy);
            // Convert triangles back to quads if they look nice
            mesh_reduced.Faces.ConvertTrianglesToQuads(5.0 * Math.PI / 180.0, 2.0);

            meshList.Add(mesh_reduced);
            object_progress_reporter.CumulativeFacesReduced += faces_reduced;
          }
          else
          {
            // Each mesh is reduced independently and when a mesh can't be reduced enough to reach given reduction percentage
            // it leaves the mesh as is.
            if (cancellationToken.IsCancellationRequested) // It's possible that the mesh reduce function gets cancelled mid-way
              return false;                                // and returns false, so make sure to check that first

            cumulative_faces_reduced_so_far += current_face_count;
            // Raises the overall target by what this mesh was meant to lose, so the progress of
            // the others is still measured against what can be reached.
            object_progress_reporter.TotalDesiredFaceCount += (current_face_count - desired_poly_count);
            object_progress_reporter.FailedReductionCount++;
            meshList.Add(null);
          }
        }
      }
      finally
      {
        object_progress_reporter.End();
      }
      
      bool any_mesh_reduced = false;
      if (object_progress_reporter.FailedReductionCount == object_progress_reporter.ObjectCount)
      { 
        // All selected objects' meshes failed to reduce
        if (object_progress_reporter.ObjectCount == 1)
          RhinoApp.WriteLine(string.Format(Localization.LocalizeString("The mesh could not be reduced.", 141)));
        else
          RhinoApp.WriteLine(string.Format(Localization.LocalizeString("None of the meshes could be reduced.", 142)));

        // Input locked points may be preventing the mesh reduction from succeeding, so mention this in the message
        if (!cancellationToken.IsCancellationRequested && AnyLockedComponents(objectSelection, lockedComponentStack))
          RhinoApp.WriteLine(Localization.LocalizeString("The locked points may make the requested polygon count unreachable. Try locking fewer points, or asking for a higher count.", 1433));
      }
      else
      {
        // Shown as the percentage of faces removed. Going from 1000 to 400 faces reports 60 %.
        int reduction_percent = (int)Math.Round(FractionToPercent((total_face_count - cumulative_faces_reduced_so_far), total_face_count));
        RhinoApp.WriteLine(string.Format(CultureInfo.InvariantCulture.NumberFormat, Localization.LocalizeString("Reduced from {0} faces to {1} faces ({2} %)", 149),
          total_face_count, cumulative_faces_reduced_so_far, reduction_percent));
        if (object_progress_reporter.FailedReductionCount > 0)
          RhinoApp.WriteLine(string.Format(CultureInfo.InvariantCulture.NumberFormat, Localization.LocalizeString("Number of meshes that failed to be reduced: {0} (de-selected)", 143), object_progress_reporter.FailedReductionCount));
        any_mesh_reduced = true;
      }

      for (int i = 0; i < object_count; ++i)
      {
        // Failed meshes, or every mesh when none was reduced, are deselected, so what stays
        // selected is what changed.
        if (null == meshList[i] || !any_mesh_reduced)
          objectSelection[i].Object().Select(false);
      }

      RhinoApp.SetCommandPrompt(null);
      if (display)
        doc.Views.Redraw();
      return true;
    }

    // True when the caller locked any mesh point at all
    private static bool AnyLockedComponents(IList<ObjRef> objectSelection, ComponentSelectionStack lockedComponentStack)
    {
      foreach (var obj_ref in objectSelection)
      {
        var list = lockedComponentStack.Current(obj_ref.ObjectId);
        if (null != list && 0 < list.Count)
          return true;
      }
      return false;
    }

    // Reduces a mesh that is exactly a regular quad grid, open at the rim in both directions, by
    // dropping whole rows and columns of the grid, so that the result is a coarser grid of quads.
    // The strides are picked to make the result as close to the wanted poly count as the
    // grid allows. The topology is worked out from the faces, and the mesh is only reduced
    // when it is exactly such a grid
    private static bool TryReduceQuadGrid(Mesh mesh, int targetQuadCount, IList<ComponentIndex> lockedComponents, out Mesh reduced)
    {
      reduced = null;
      if (!TryBuildQuadGridCoordinates(mesh, out int[] gridI, out int[] gridJ, out int spanU, out int spanV))
        return false;

      // Pick the strides
      ChooseGridStrides(spanU, spanV, targetQuadCount, out int strideU, out int strideV);
      bool[] keepU = GridLinesToKeep(spanU, strideU);
      bool[] keepV = GridLinesToKeep(spanV, strideV);

      // Never drop a grid line through a locked mesh point
      if (null != lockedComponents)
      {
        MeshTopologyVertexList locked_topologyvertices = mesh.TopologyVertices;
        foreach (ComponentIndex ci in lockedComponents)
        {
          int topv = -1;
          if (ComponentIndexType.MeshTopologyVertex == ci.ComponentIndexType)
            topv = ci.Index;
          else if (ComponentIndexType.MeshVertex == ci.ComponentIndexType
            && 0 <= ci.Index && ci.Index < mesh.Vertices.Count)
            topv = locked_topologyvertices.TopologyVertexIndex(ci.Index);
          if (0 <= topv && topv < gridI.Length)
          {
            // A locked point keeps both of its grid lines. The result can then have more quads
            // than the strides aimed for, and this is checked against the source count below.
            keepU[gridI[topv]] = true;
            keepV[gridJ[topv]] = true;
          }
        }
      }

      // Build the reduced grid out of the surviving grid lines
      if (!BuildSubGrid(mesh, gridI, gridJ, spanU, spanV, keepU, keepV, out Mesh result))
        return false;

      // A grid that locks keep from getting any smaller counts as not reduced, so the caller falls
      // back to edge collapses.
      if (result.Faces.Count >= mesh.Faces.Count)
        return false;

      reduced = result;
      return true;
    }

    // Works out the grid coordinates of each topology vertex of a mesh of quads, so that
    // gridI[i] and gridJ[i] give the position of topology vertex i in a span[U, V] grid of quads.
    // Returns false when the mesh is not a quad grid - closed bands, tubes, meshes of triangles,
    // meshes with gaps - or when its quads aren't consistently wound
    private static bool TryBuildQuadGridCoordinates(Mesh mesh, out int[] gridI, out int[] gridJ, out int spanU, out int spanV)
    {
      gridI = null;
      gridJ = null;
      spanU = 0;
      spanV = 0;

      int quad_count = mesh.Faces.Count;
      if (quad_count < 1 || mesh.Faces.QuadCount != quad_count)
        return false;

      // Meshes with coincident vertices are refused
      MeshTopologyVertexList topologyvertices = mesh.TopologyVertices;
      int topv_count = topologyvertices.Count;
      if (topv_count != mesh.Vertices.Count)
        return false;

      int[][] quad_topvs = new int[quad_count][];
      var edge_owner = new Dictionary<long, int>(2 * quad_count);
      var interior_edges = new List<KeyValuePair<int, int>>();
      for (int i = 0; i < quad_count; ++i)
      {
        MeshFace face = mesh.Faces[i];
        if (!face.IsQuad)
          return false;
        int[] topvs = { topologyvertices.TopologyVertexIndex(face.A), topologyvertices.TopologyVertexIndex(face.B),
            topologyvertices.TopologyVertexIndex(face.C), topologyvertices.TopologyVertexIndex(face.D) };
        quad_topvs[i] = topvs;
        for (int j = 0; j < 4; ++j)
        {
          long key = EdgeKey(topvs[j], topvs[(j + 1) % 4], topv_count);
          if (edge_owner.TryGetValue(key, out int other_quad))
          {
            if (other_quad < 0)
              return false; // Three or more quads share an edge
            // A value of -1 marks an edge already shared by two quads. A third quad on that edge
            // is refused above, so each interior edge is recorded exactly once.
            edge_owner[key] = -1;
            interior_edges.Add(new KeyValuePair<int, int>(other_quad, i));
          }
          else
          {
            edge_owner[key] = i;
          }
        }
      }

      // Adjacency of the quads
      var neighbors = new List<int>[quad_count];
      foreach (KeyValuePair<int, int> pair in interior_edges)
      {
        if (null == neighbors[pair.Key])
          neighbors[pair.Key] = new List<int>();
        if (null == neighbors[pair.Value])
          neighbors[pair.Value] = new List<int>();
        neighbors[pair.Key].Add(pair.Value);
        neighbors[pair.Value].Add(pair.Key);
      }

      // Walk the quads out from one of them, placing the topology vertices on a grid
      var grid_i = new int[topv_count];
      var grid_j = new int[topv_count];
      var placed = new bool[topv_count];
      var quad_placed = new bool[quad_count];
      // The first quad's corners fix the orientation of the whole grid. Every later quad is placed
      // from an edge it shares with an already placed one, so the coordinates may go negative and
      // are shifted to start at zero below.
      int[] start = quad_topvs[0];
      SetGridCoordinate(grid_i, grid_j, placed, start[0], 0, 0);
      SetGridCoordinate(grid_i, grid_j, placed, start[1], 1, 0);
      SetGridCoordinate(grid_i, grid_j, placed, start[2], 1, 1);
      SetGridCoordinate(grid_i, grid_j, placed, start[3], 0, 1);
      quad_placed[0] = true;
      var quad_queue = new Queue<int>();
      quad_queue.Enqueue(0);
      int placed_quad_count = 1;
      while (quad_queue.Count > 0)
      {
        List<int> quad_neighbors = neighbors[quad_queue.Dequeue()];
        if (null == quad_neighbors)
          continue;
        foreach (int neighbor in quad_neighbors)
        {
          if (quad_placed[neighbor])
            continue;
          if (!PlaceQuad(quad_topvs[neighbor], grid_i, grid_j, placed))
            return false; // Not a consistently wound quad grid
          quad_placed[neighbor] = true;
          placed_quad_count++;
          quad_queue.Enqueue(neighbor);
        }
      }
      if (placed_quad_count != quad_count)
        return false; // More than one connected part
      int min_i = int.MaxValue;
      int min_j = int.MaxValue;
      int max_i = int.MinValue;
      int max_j = int.MinValue;
      for (int i = 0; i < topv_count; ++i)
      {
        if (!placed[i])
          return false; // A vertex that no quad uses
        min_i = Math.Min(min_i, grid_i[i]);
        min_j = Math.Min(min_j, grid_j[i]);
        max_i = Math.Max(max_i, grid_i[i]);
        max_j = Math.Max(max_j, grid_j[i]);
      }
      // Start the coordinates from zero
      for (int i = 0; i < topv_count; ++i)
      {
        grid_i[i] -= min_i;
        grid_j[i] -= min_j;
      }
      spanU = max_i - min_i;
      spanV = max_j - min_j;
      if (spanU < 1 || spanV < 1)
        return false;
      // A vertex that no quad uses has already been refused, and so this equation defines
      // exactly what it asks for - every quad of a regular grid on a distinct integer grid
      if ((long)(spanU + 1) * (spanV + 1) != topv_count || (long)spanU * spanV != quad_count)
        return false;
      var occupied = new bool[(spanU + 1) * (spanV + 1)];
      // Each grid point may hold only one vertex. Together with the counts checked above, this
      // proves the quads tile the rectangle exactly once; a folded grid would land two vertices on
      // one cell.
      for (int i = 0; i < topv_count; ++i)
      {
        int cell = grid_j[i] * (spanU + 1) + grid_i[i];
        if (occupied[cell])
          return false; // Two vertices on one grid point, so a distorted and folded grid
        occupied[cell] = true;
      }
      gridI = grid_i;
      gridJ = grid_j;
      return true;
    }

    private static long EdgeKey(int topv0, int topv1, int topvCount)
    {
      int low = Math.Min(topv0, topv1);
      int high = Math.Max(topv0, topv1);
      // Orders the pair so that both directions of an edge give the same key. With 10 topology
      // vertices, the edge 7-3 and the edge 3-7 both give 3 * 10 + 7 = 37. The long keeps large
      // meshes from overflowing int.
      return (long)low * topvCount + high;
    }

    private static void SetGridCoordinate(int[] gi, int[] gj, bool[] placed, int tv, int i, int j)
    {
      gi[tv] = i;
      gj[tv] = j;
      placed[tv] = true;
    }

    // Places the other two corners of a quad from the first of its edges whose two ends are
    // both already placed. Returns false when no such edge exists or the corners don't fit
    private static bool PlaceQuad(int[] corners, int[] gi, int[] gj, bool[] placed)
    {
      for (int edge = 0; edge < 4; ++edge)
      {
        int tv0 = corners[edge];
        int tv1 = corners[(edge + 1) % 4];
        if (placed[tv0] && placed[tv1])
        {
          int u = gi[tv1] - gi[tv0];
          int v = gj[tv1] - gj[tv0];
          if (Math.Abs(u) + Math.Abs(v) != 1)
            return false;
          // Either side of the edge
          int outU = -v;
          int outV = u;
          int other0 = corners[(edge + 2) % 4];
          int other1 = corners[(edge + 3) % 4];
          if (!AssignGridCoordinate(gi, gj, placed, other0, gi[tv1] + outU, gj[tv1] + outV))
            return false;
          if (!AssignGridCoordinate(gi, gj, placed, other1, gi[tv0] + outU, gj[tv0] + outV))
            return false;
          return true;
        }
      }
      return false;
    }

    // An already placed vertex could land on a different coordinate when the quads wrap
    // around, and that is not a flat quad grid
    private static bool AssignGridCoordinate(int[] gi, int[] gj, bool[] placed, int tv, int i, int j)
    {
      if (placed[tv])
        return gi[tv] == i && gj[tv] == j;
      SetGridCoordinate(gi, gj, placed, tv, i, j);
      return true;
    }

    // Picks the strides - how many quads apart the kept grid lines are - for the wanted
    // poly count. The pick is the pair whose resulting quad count is closest to the target,
    // then the pair whose two strides are closest to one another
    private static void ChooseGridStrides(int spanU, int spanV, int targetQuadCount, out int strideU, out int strideV)
    {
      strideU = 1;
      strideV = 1;
      // A target at or above the current quad count keeps every line. Otherwise every stride pair
      // is tried, which costs spanU * spanV steps.
      if (targetQuadCount >= (long)spanU * spanV)
        return;
      long best_difference = long.MaxValue;
      int best_imbalance = int.MaxValue;
      for (int u = 1; u <= spanU; ++u)
      {
        // Counts the cells left along U after keeping every u-th line, rounding up because the
        // last line is always kept. For a span of 10 and a stride of 3 that is (10 + 2) / 3 = 4
        // cells.
        int iu = (spanU + u - 1) / u;
        for (int v = 1; v <= spanV; ++v)
        {
          int iv = (spanV + v - 1) / v;
          long difference = Math.Abs((long)iu * iv - targetQuadCount);
          int imbalance = Math.Abs(u - v);
          // For a 10 by 10 grid with a target of 25, strides 2 and 2 give 5 * 5 = 25 exactly. That
          // pair also beats 1 and 4, because the strides are equal.
          if (difference < best_difference || (difference == best_difference && imbalance < best_imbalance))
          {
            best_difference = difference;
            best_imbalance = imbalance;
            strideU = u;
            strideV = v;
          }
        }
      }
    }

    // The grid lines kept at a given stride: every stride-th line, starting from the first
    private static bool[] GridLinesToKeep(int span, int stride)
    {
      var keep = new bool[span + 1];
      for (int i = 0; i <= span; i += stride)
        keep[i] = true;
      // The first and last lines are always kept, so the outline stays the same. With a span of 5
      // and a stride of 2, lines 0, 2, 4 and 5 are kept, and the last cell is one quad wide.
      keep[0] = true;
      keep[span] = true;
      return keep;
    }

    // Builds the mesh of the surviving grid lines, taking each vertex from wherever it
    // started out in the source mesh, so that it carries its normal and colors with it
    private static bool BuildSubGrid(Mesh mesh, int[] gridI, int[] gridJ, int spanU, int spanV, bool[] keepU, bool[] keepV, out Mesh reduced)
    {
      reduced = null;
      var iseq = new List<int>();
      for (int i = 0; i <= spanU; ++i)
      {
        if (keepU[i])
          iseq.Add(i);
      }
      var jseq = new List<int>();
      for (int j = 0; j <= spanV; ++j)
      {
        if (keepV[j])
          jseq.Add(j);
      }
      // A grid needs at least two lines each way to make one quad. This always holds while the
      // outer lines are kept.
      if (iseq.Count < 2 || jseq.Count < 2)
        return false;

      // Which vertex of the source mesh sits at each grid point
      int[] grid = new int[(spanU + 1) * (spanV + 1)];
      for (int i = 0; i < grid.Length; ++i)
        grid[i] = -1;
      for (int i = 0; i < gridI.Length; ++i)
        grid[gridJ[i] * (spanU + 1) + gridI[i]] = i;
      MeshTopologyVertexList topologyvertices = mesh.TopologyVertices;

      var result = new Mesh();
      if (mesh.Vertices.UseDoublePrecisionVertices)
        result.Vertices.UseDoublePrecisionVertices = true;
      // Normals, texture coordinates and colors are copied only when the source has one per
      // vertex. This keeps the result's lists the same length as its vertex list.
      bool keepNormals = mesh.Normals.Count == mesh.Vertices.Count;
      bool keepTextures = mesh.TextureCoordinates.Count == mesh.Vertices.Count;
      bool keepColors = mesh.VertexColors.Count == mesh.Vertices.Count;
      var indices = new int[iseq.Count, jseq.Count];
      for (int j = 0; j < jseq.Count; ++j)
      {
        for (int i = 0; i < iseq.Count; ++i)
        {
          int sourceTopV = grid[jseq[j] * (spanU + 1) + iseq[i]];
          if (sourceTopV < 0)
            return false;
          int[] verts = topologyvertices.MeshVertexIndices(sourceTopV);
          if (null == verts || 0 == verts.Length)
            return false;
          int sourceVert = verts[0];
          // Each kept grid point becomes exactly one vertex, taken from the first mesh vertex of
          // its topology vertex. Coincident vertices were refused earlier, so there is only one.
          indices[i, j] = result.Vertices.Add(mesh.Vertices.Point3dAt(sourceVert));
          if (keepNormals)
            result.Normals.Add(mesh.Normals[sourceVert]);
          if (keepTextures)
            result.TextureCoordinates.Add(mesh.TextureCoordinates[sourceVert]);
          if (keepColors)
            result.VertexColors.Add(mesh.VertexColors[sourceVert]);
        }
      }
      for (int j = 0; j + 1 < jseq.Count; ++j)
      {
        for (int i = 0; i + 1 < iseq.Count; ++i)
          result.Faces.AddFace(indices[i, j], indices[i + 1, j], indices[i + 1, j + 1], indices[i, j + 1]);
      }
      result.FaceNormals.ComputeFaceNormals();
      if (!keepNormals)
        result.Normals.ComputeNormals();
      reduced = result;
      return true;
    }

    // Remembers, for every face of a triangulated mesh, the index of the source face it came from.
    // The triangulation keeps each source face's first triangle in place and appends the second
    // triangle of every quad after them. Anything that doesn't fit that pattern is refused, as the
    // resulting Face Tags must account for every face of the mesh being reduced
    private static int[] SourceFaceTags(Mesh source, Mesh triangulated)
    {
      int source_quad_count = source.Faces.Count;
      int triangulated_face_count = triangulated.Faces.Count;
      if (source_quad_count == 0 || triangulated_face_count < source_quad_count || source.Faces.QuadCount == 0)
        return System.Array.Empty<int>();

      int[] source_faces = source.Faces.ToIntArray(false);
      int[] triangulated_faces = triangulated.Faces.ToIntArray(false);
      if (source_faces.Length != 4 * source_quad_count || triangulated_faces.Length != 4 * triangulated_face_count)
        return System.Array.Empty<int>();

      int[] face_owner = new int[triangulated_face_count];

      // The first triangulated faces come from the source faces in order
      int quad_count = source_quad_count;
      // Relies on the triangulation keeping face i at index i and appending each quad's second
      // triangle after all the source faces, in source order. For 3 quads, faces 0-2 keep their
      // indices and faces 3-5 are the second halves.
      for (int i = 0; i < source_quad_count; ++i)
      {
        face_owner[i] = i;
        // In the int array, a triangle repeats its third index as the fourth, so C == D marks a
        // face that was already a triangle.
        if (source_faces[4 * i + 2] == source_faces[4 * i + 3])
          continue; // Already a triangle before the triangulation

        // A quad was split in two, its second triangle appended after the source faces
        if (quad_count >= triangulated_face_count)
          return System.Array.Empty<int>();
        face_owner[quad_count++] = i;
      }

      // Every triangulated face must be claimed exactly once. Otherwise the tags would not line up
      // with the faces, and nothing is tagged.
      if (quad_count != triangulated_face_count)
        return System.Array.Empty<int>();

      // Every triangle must be made of the vertices of the source face it is tagged with
      for (int i = 0; i < triangulated_face_count; ++i)
      {
        // face_owner holds source face indices, so this offset points into the source int array,
        // not the triangulated one.
        int source_index = 4 * face_owner[i];
        int triangulated_index = 4 * i;
        // Every triangulated face must be a triangle, and each of its corners must come from its
        // tagged source face.
        if (triangulated_faces[triangulated_index + 2] != triangulated_faces[triangulated_index + 3])
          return System.Array.Empty<int>();
        
        for (int j = 0; j < 3; ++j)
        {
          int vertex = triangulated_faces[triangulated_index + j];
          if (vertex != source_faces[source_index]
            && vertex != source_faces[source_index + 1]
            && vertex != source_faces[source_index + 2]
            && vertex != source_faces[source_index + 3])
            return System.Array.Empty<int>();
        }
      }

      return face_owner;
    }

    // Finds the source quads the reduction did not work on, from the Face Tags left on the reduced
    // mesh, and rebuilds every one of them out of its own two faces. Returns how many quads it saved
    private static int RestoreUntouchedQuads(Mesh mesh, int[] faceTags, Mesh source)
    {
      int source_quad_count = source.Faces.Count;
      int face_count = mesh.Faces.Count;
      if (faceTags.Length != face_count || source_quad_count == 0)
        return 0;

      int[] source_faces = source.Faces.ToIntArray(false);
      int[] faces = mesh.Faces.ToIntArray(false);
      if (source_faces.Length != 4 * source_quad_count || faces.Length != 4 * face_count)
        return 0;

      Point3d[] source_points = source.Vertices.ToPoint3dArray();
      Point3d[] points = mesh.Vertices.ToPoint3dArray();

      // The reduced mesh face that holds each untouched source quad's first triangle, -1 when none
      // was seen yet, and -2 once the quad has been rebuilt
      var face_of_quad = new int[source_quad_count];
      for (int i = 0; i < source_quad_count; ++i)
        face_of_quad[i] = -1;

      var twin_faces = new List<int>();
      for (int i = 0; i < face_count; ++i)
      {
        int quad_index = faceTags[i];
        if (quad_index < 0 || quad_index >= source_quad_count)
          continue;
        
        // Only a source quad
        int source_index = 4 * quad_index;
        if (source_faces[source_index + 2] == source_faces[source_index + 3])
          continue;
        
        // Only a plain triangle
        int face_index = 4 * i;
        if (faces[face_index + 2] != faces[face_index + 3])
          continue;
        
        // And only a genuine pair, two triangles sharing an edge inside the source quad outline
        int twin = face_of_quad[quad_index];
        // A third triangle tagged with an already rebuilt quad is left as it is.
        if (-2 == twin)
          continue; // Already rebuilt
        if (-1 == twin)
        {
          face_of_quad[quad_index] = i;
          continue;
        }

        // Only when the two triangles of a quad still share their diagonal and sit on the source
        // quad's exact corner points is the pair joined. Otherwise the first triangle stays
        // remembered, and a later triangle may still pair with it.
        if (TryJoinTwinTriangles(faces, 4 * twin, face_index, source_faces, source_index, points, source_points, out MeshFace quad))
        {
          // The quad replaces the first triangle in place. The second triangle is only collected
          // here, because deleting it now would shift the indices still to be visited in this
          // loop.
          mesh.Faces.SetFace(twin, quad);
          twin_faces.Add(i);
          face_of_quad[quad_index] = -2;
        }
      }

      if (twin_faces.Count > 0)
      { 
        // Deleted all at once after the loop, then face normals are recomputed, since the face
        // list changed.
        mesh.Faces.DeleteFaces(twin_faces, false);
        mesh.FaceNormals.ComputeFaceNormals();
      }
      return twin_faces.Count;
    }

    // Joins two triangles into the quad spanned by their shared edge, in the source quad's order.
    // Refuses anything that isn't two triangles sharing an edge in opposite directions, with
    // distinct far vertices, whose corners match the source quad's points
    private static bool TryJoinTwinTriangles(int[] faces, int t1, int t2, int[] sourceFaces, int s, Point3d[] points, Point3d[] sourcePoints, out MeshFace quad)
    {
      quad = default(MeshFace);
      for (int e0 = 0; e0 < 3; ++e0)
      {
        int tA = faces[t1 + e0];
        int tB = faces[t1 + (e0 + 1) % 3];
        int tF = faces[t1 + (e0 + 2) % 3];
        for (int e1 = 0; e1 < 3; ++e1)
        {
          if (faces[t2 + e1] != tB || faces[t2 + (e1 + 1) % 3] != tA)
            continue; // Not two triangles opposing one way round the same edge
          int tG = faces[t2 + (e1 + 2) % 3];
          if (tG == tF)
            return false; // Two copies of the same triangle
          // Walking the shared edge's end, the far corner of the first triangle, the edge's start
          // and the far corner of the second gives the quad outline in the triangles' winding.
          int[] ring = { tB, tF, tA, tG };

          // The corner of the source quad that the ring starts at
          for (int r = 0; r < 4; ++r)
          {
            bool matches = true;
            for (int k = 0; k < 4 && matches; ++k)
              matches = points[ring[k]] == sourcePoints[sourceFaces[s + (r + k) % 4]];
            if (!matches)
              continue;
            // Rotates the ring so the quad starts at the same corner as the source quad. If
            // ring[k] matches source corner (r + k) % 4, then source corner 0 sits at ring[(4 - r)
            // % 4].
            quad = new MeshFace(ring[(4 - r) % 4], ring[(5 - r) % 4], ring[(6 - r) % 4], ring[(7 - r) % 4]);
            return true;
          }
          return false; // The ring doesn't match the source quad
        }
      }
      return false; // No two triangles share one of their edges
    }

    private sealed class MeshReductionThread
    {
      private readonly Mesh m_mesh;
      private readonly ReduceMeshParameters m_parameters;
      private bool m_reduced;
      private System.Runtime.ExceptionServices.ExceptionDispatchInfo m_failure;

      private MeshReductionThread(Mesh mesh, ReduceMeshParameters parameters)
      {
        m_mesh = mesh;
        m_parameters = parameters;
      }

      public static bool Reduce(RhinoDoc doc, Mesh mesh, ReduceMeshParameters parameters)
      {
        using (var abortJob = new GetCancel())
        {
          // Track both the cancellation of the command question and the caller's one
          parameters.CancelToken = CancellationTokenSource.CreateLinkedTokenSource(abortJob.Token, parameters.CancelToken).Token;
          var thread = new MeshReductionThread(mesh, parameters);
          // The reduction runs on a worker task while the wait keeps the main thread handling
          // events, so cancel requests can arrive during it.
          abortJob.Wait(Task.Run(thread.Run), doc);
          // Rethrows, with the original stack, any exception the worker caught, so a failure in
          // Reduce does not get lost as a plain false.
          thread.m_failure?.Throw();
          return thread.m_reduced;
        }
      }

      // Reduce() reads reduced only after the task has been waited for to completion ; Run() just traps
      // any exception on this background thread to be rethrown on the main thread
      private void Run()
      {
        try
        {
          // Written on the worker thread and read only after the wait has returned.
          m_reduced = m_mesh.Reduce(m_parameters, false);
        }
        catch (Exception failure)
        {
          m_failure = System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure);
        }
      }
    }


    #region Dialog

    private class ReduceMeshDialog : Dialog<bool>
    { 
      private readonly RhinoDoc m_doc;
      private readonly IList<ObjRef> m_objectSelection;
      private readonly RhinoList<Mesh> m_mesh_array;
      private readonly int m_accuracy;
      private readonly int m_face_count;
      private bool m_have_previewed;

      public double ReducePercent;
      public bool PlanarOnly;
      public int RadioButtonChecked;
      public bool ShowLocked;
      public double CreaseAngleDegrees;
      public bool CreaseCornersOnly;
      public bool KeepGrid;
      public bool KeepQuads;
      public ReduceMeshPreviewDisplayType PreviewDisplayType;

      /// <summary>
      /// Set while one stepper updates the other, so that change doesn't echo back and overwrite
      /// the value being typed.
      /// </summary>
      private bool bReduceAmountSyncing;
      private ComponentSelectionStack m_locked_components;
      private CheckBox m_preview_check_box;
      private DropDown m_preview_display_type_drop_down;
      private Label m_preview_status_label;
      private ProgressBar m_preview_progress_bar;
      private NumericStepper m_reduce_to_numeric_up_down;
      private NumericStepper m_reduce_by_numeric_up_down;
      private RadioButton m_radio_button_0;
      private RadioButton m_radio_button_1;
      private RadioButton m_radio_button_2;
      private Button m_add_locked_button;
      private Button m_remove_locked_button;
      private Button m_undo_locked_button;
      private Button m_lock_naked_edges;
      private Button m_lock_creases_button;
      private NumericStepper m_crease_angle_stepper;
      private CheckBox m_crease_corners_check_box;
      private CheckBox m_keep_grid_check_box;
      private CheckBox m_keep_quads_check_box;
      private CheckBox m_draw_locked_check_box;

      private double m_previewed_reduce_percent;
      private bool m_previewed_planar_only;
      private bool m_previewed_keep_grid;
      private bool m_previewed_keep_quads;
      private ComponentSelection m_previewed_locked_components;
      private bool m_creases_are_locked;
      private bool m_generating_preview;
      private bool m_preview_superseded;
      private UITimer m_preview_recompute_timer;
      private CancellationTokenSource m_cancellation_token_source;
      private DrawMeshPreviewDisplayConduit m_preview_display_conduit;

      public ReduceMeshDialog(RhinoDoc doc, IList<ObjRef> objectSelection, RhinoList<Mesh> meshArray, int faceCount, double reducePercent, bool planarOnly, int accuracy, int radioButtonChecked, bool showLocked, double creaseAngleDegrees, bool creaseCornersOnly, bool keepGrid, bool keepQuads, ReduceMeshPreviewDisplayType previewDisplayType)
      {
        m_doc = doc;
        m_objectSelection = objectSelection;
        m_mesh_array = meshArray;
        m_face_count = faceCount;
        m_locked_components = new ComponentSelectionStack();
        this.ReducePercent = reducePercent;
        this.PlanarOnly = planarOnly;
        this.RadioButtonChecked = radioButtonChecked;
        this.ShowLocked = showLocked;
        this.CreaseAngleDegrees = creaseAngleDegrees;
        this.CreaseCornersOnly = creaseCornersOnly;
        this.KeepGrid = keepGrid;
        this.KeepQuads = keepQuads;
        this.PreviewDisplayType = previewDisplayType;
        m_accuracy = accuracy;
        BuildUi();
        UpdateUi();
        m_cancellation_token_source = null;
        this.bReduceAmountSyncing = false;
        this.UseRhinoStyle();
      }

      private void BuildUi()
      {
        bool platform_running_on_mac = HostUtils.RunningOnOSX;

        Title = Localization.LocalizeString("Reduce Mesh", 615);
        Resizable = false;
        Result = false;
        DefaultButton = new Button { Text = platform_running_on_mac ? Localization.LocalizeString("Reduce", 185) : Localization.LocalizeString("O&K", 151) };
        DefaultButton.Click += DefaultButton_Click;
        AbortButton = new Button { Text = Localization.LocalizeString("C&ancel", 152) };
        AbortButton.Click += AbortButton_Click;

        m_preview_check_box = new CheckBox { Text = Localization.LocalizeString("P&review", 153) };
        m_preview_check_box.CheckedChanged += previewCheckBox_CheckedChanged;

        m_preview_display_type_drop_down = new DropDown
        {
          DataStore = new[]
            {
              Localization.LocalizeString("Wireframe", 183),
              Localization.LocalizeString("Shaded", 1424),
              Localization.LocalizeString("Shaded with wires", 1425),
              Localization.LocalizeString("Ghosted over original", 1426)
            },
          SelectedIndex = (int)PreviewDisplayType,
          ToolTip = Localization.LocalizeString("How the reduced mesh is drawn while the preview is shown", 1427)
        };
        m_preview_display_type_drop_down.SelectedIndexChanged += previewDisplayTypeChanged;

        m_preview_recompute_timer = new UITimer { Interval = PREVIEW_RECOMPUTE_DELAY_SECONDS };
        m_preview_recompute_timer.Elapsed += previewRecomputeTimerElapsed;

        m_preview_status_label = new Label { Text = string.Empty, Font = SystemFonts.Default(SystemFonts.Default().Size - 1.0f), TextColor = Colors.Gray };
        m_preview_progress_bar = new ProgressBar
        {
          Height = 7,
          MinValue = 0,
          MaxValue = 100,
          Visible = false
        };

        m_add_locked_button = new Button { Text = Localization.LocalizeString("A&dd", 986) };
        m_add_locked_button.Click += (s, e) => this.PushPickButton(addLockedButton_Click);

        m_remove_locked_button = new Button { Text = Localization.LocalizeString("R&emove", 987) };
        m_remove_locked_button.Click += (s, e) => this.PushPickButton(removeLockedButton_Click);

        m_undo_locked_button = new Button { Text = Localization.LocalizeString("U&ndo", 988) };
        m_undo_locked_button.Click += undoLockedButton_Click;

        m_lock_naked_edges = new Button { Text = Localization.LocalizeString("Add all n&aked", 989) };
        m_lock_naked_edges.Click += addAllNakedButton_Click;

        m_lock_creases_button = new Button { Text = Localization.LocalizeString("Add c&reases", 184) };
        m_lock_creases_button.Click += addCreasesButton_Click;

        m_crease_angle_stepper = new NumericStepper
        {
          Width = 100,
          DecimalPlaces = 1,
          Increment = 5.0,
          MinValue = 0.0,
          MaxValue = 180.0,
          Value = this.CreaseAngleDegrees,
          ToolTip = Localization.LocalizeString("Edges whose faces meet at more than this angle are creases", 1409)
        };
        m_crease_angle_stepper.ValueChanged += creaseOptionChanged;

        // The grid option only matters for a regular open quad grid, and the quad option for a mesh with quads
        bool grid_options_available = SelectionIsQuadGrid();
        bool quad_options_available = SelectionHasQuads();
        // Options that can't apply to the selection start off and disabled, even when they were on
        // last time.
        KeepGrid &= grid_options_available;
        KeepQuads &= quad_options_available;

        m_keep_grid_check_box = new CheckBox
        {
          Text = Localization.LocalizeString("Keep &grid", 1410),
          Checked = KeepGrid,
          Enabled = grid_options_available,
          ToolTip = grid_options_available
            ? Localization.LocalizeString("Reduce a regular quad grid by dropping whole rows and columns, so that the result stays a grid", 1411)
            : Localization.LocalizeString("No selected mesh is a single rectangular quad grid", 1416)
        };

        m_keep_quads_check_box = new CheckBox
        {
          Text = Localization.LocalizeString("Keep &quads", 1418),
          Checked = KeepQuads,
          Enabled = quad_options_available,
          ToolTip = quad_options_available
            ? Localization.LocalizeString("Give back as quads the input quads the reduction did not touch", 1419)
            : Localization.LocalizeString("No selected mesh has quads", 1420)
        };

        m_crease_corners_check_box = new CheckBox
        {
          Text = Localization.LocalizeString("Corners o&nly", 1421),
          Checked = CreaseCornersOnly,
          ToolTip = Localization.LocalizeString("Lock only the ends, branches and turns of a crease, so that it may still be simplified along its length", 1422)
        };
        m_crease_corners_check_box.CheckedChanged += creaseCornersChanged;


        m_draw_locked_check_box = new CheckBox { Text = Localization.LocalizeString("S&how", 990) };
        this.m_draw_locked_check_box.Checked = ShowLocked;
        this.m_draw_locked_check_box.CheckedChanged += drawLockedCheckBox_CheckedChanged;
        Closed += OnClosed;

        Label label_starting_count = new Label { Text = Localization.LocalizeString("Starting polygon count", 1431) };
        Label starting_face_count = new Label { Text = m_face_count.ToString("N0") };
        Size spacingSize = RhinoLayout.Spacing(RhinoLayout.SpacingType.Standard);
        TableLayout face_count_layout = new TableLayout
        {
          Spacing = spacingSize,
          Rows =
          {
            new TableRow(label_starting_count, starting_face_count)
          }
        };

        m_reduce_to_numeric_up_down = new NumericStepper
        {
          Width = 100,
          Increment = 1,
          MinValue = 1,
          MaxValue = m_face_count,
          Value = PercentMultiply(100.0 - ReducePercent, m_face_count),
          FormatString = "N0"
        };
        m_reduce_by_numeric_up_down = new NumericStepper
        {
          Width = 100,
          DecimalPlaces = 0,
          Increment = 1.0,
          MinValue = 0,
          MaxValue = 100,
          Value = Math.Round(ReducePercent),
          FormatString = "N0"
        };

        m_reduce_to_numeric_up_down.ValueChanged += ReduceToNumericStepperOnValueChanged;
        m_reduce_by_numeric_up_down.ValueChanged += ReduceByNumericStepperOnValueChanged;

        Label label_polygons = new Label { Text = Localization.LocalizeString("polygons", 156) };
        Label label_percent = new Label { Text = Localization.LocalizeString("percent", 158) };

        this.m_radio_button_0 = new RadioButton { Text = Localization.LocalizeString("Reduce to", 155) };
        this.m_radio_button_1 = new RadioButton(this.m_radio_button_0) { Text = Localization.LocalizeString("Reduce by", 157) };
        this.m_radio_button_2 = new RadioButton(this.m_radio_button_0) { Text = Localization.LocalizeString("Planar only", 159) };
        this.m_radio_button_0.CheckedChanged += (a, b) => {
          if (this.m_radio_button_0.Checked)
          {
            this.RadioButtonChecked = 0;
          }
          UpdateUi();
        };
        this.m_radio_button_1.CheckedChanged += (a, b) => {
          if (this.m_radio_button_1.Checked)
          {
            this.RadioButtonChecked = 1;
          }
          UpdateUi();
        };
        this.m_radio_button_2.CheckedChanged += (a, b) => {
          if (this.m_radio_button_2.Checked)
          {
            this.RadioButtonChecked = 2;
          }
          UpdateUi();
        };

        switch (this.RadioButtonChecked)
        {
        case (0):
          this.m_radio_button_0.Checked = true;
          break;
        case (1):
          this.m_radio_button_1.Checked = true;
          break;
        case (2):
          this.m_radio_button_2.Checked = true;
          break;
        }

        TableLayout reduce_using_layout = new TableLayout
        {
          Spacing = spacingSize,
          Rows =
          {
            new TableRow(m_radio_button_0, m_reduce_to_numeric_up_down, label_polygons),
            new TableRow(m_radio_button_1, m_reduce_by_numeric_up_down, label_percent),
            new TableRow(m_radio_button_2, null)
          }
        };

        TableLayout reduction_options_layout = new TableLayout
        {
          Spacing = spacingSize,
          Rows =
          {
            new TableRow(m_keep_grid_check_box, null),
            new TableRow(m_keep_quads_check_box, null)
          }
        };

        Label label_degrees = new Label { Text = Localization.LocalizeString("degrees", 1423) };

        TableLayout locked_options_layout = new TableLayout
        {
          Spacing = spacingSize,
          Rows =
          {
            new TableRow(m_draw_locked_check_box, null),
            new TableRow(new TableLayout
            {
              Spacing = spacingSize,
              Rows = { new TableRow(new TableCell(m_add_locked_button, true), new TableCell(m_remove_locked_button, true), new TableCell(m_undo_locked_button, true)) }
            }),
            new TableRow(new TableLayout
            {
              Spacing = spacingSize,
              Rows =
              {
                new TableRow(m_lock_naked_edges, new TableCell(), new TableCell(), null),
                new TableRow(m_lock_creases_button, m_crease_angle_stepper, label_degrees, null)
              }
            }),
            new TableRow(m_crease_corners_check_box, null)
          }
        };

        StackLayout locked_layout = new StackLayout
        {
          Spacing = spacingSize.Height,
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Items = {
            new LabelSeparator{ Text = Localization.LocalizeString("Locked Mesh Points", 617) },
            locked_options_layout
          }
        };

        TableLayout large_layout = new TableLayout
        {
          Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog),
          Spacing = new Size(spacingSize.Width, 2 * spacingSize.Height),
          Rows =
          {
            // Main row
            new TableLayout
            { 
              Spacing = spacingSize,
              Rows = { face_count_layout, reduce_using_layout } 
            },

            // Options row
            new TableLayout
            {
              Spacing = spacingSize,
              Rows =
              {
                reduction_options_layout,
                new TableRow(string.Empty),
                locked_layout,
                new TableRow(string.Empty),
                new TableLayout
                {
                  Spacing = spacingSize,
                  Rows =
                  {
                    new TableRow(m_preview_check_box, m_preview_display_type_drop_down, null)
                  }
                }
              }
            },

            // Button row
            new TableLayout
            {
              Spacing = spacingSize,
              Rows = { new TableRow { ScaleHeight = true, Cells = { null, platform_running_on_mac ? AbortButton : DefaultButton, platform_running_on_mac ? DefaultButton : AbortButton } } }
            },

            new TableLayout
            {
              Rows =
              {
                new TableRow(m_preview_status_label),
                new TableRow(new TableCell(new Panel { Height = 7, Content = m_preview_progress_bar }, true))
              }
            }
          }
        };

        Content = large_layout;

        // The ids of the selected objects, for the preview conduit
        var selectedObjectIds = new RhinoList<Guid>();
        foreach (var objRef in m_objectSelection)
        {
          if (null != objRef)
            selectedObjectIds.Add(objRef.ObjectId);
          else
            selectedObjectIds.Add(Guid.Empty);
        }

        // The conduit reads the dialog's own mesh array and lock set, so whatever is rebuilt there
        // is drawn without being handed over again.
        this.m_preview_display_conduit = new DrawMeshPreviewDisplayConduit(selectedObjectIds, m_mesh_array, m_locked_components);
        m_preview_display_conduit.Enabled = true;
        m_preview_display_conduit.ShowLocked = ShowLocked;

        this.m_keep_grid_check_box.CheckedChanged += this.reductionOptionChanged;
        this.m_keep_quads_check_box.CheckedChanged += this.reductionOptionChanged;
        UpdatePreviewLabel();
      }
      private void UpdateUi()
      {
        switch (RadioButtonChecked)
        {
        case 0:
          m_reduce_to_numeric_up_down.Enabled = true;
          m_reduce_by_numeric_up_down.Enabled = false;
          m_reduce_to_numeric_up_down.Focus();
          break;
        case 1:
          m_reduce_to_numeric_up_down.Enabled = false;
          m_reduce_by_numeric_up_down.Enabled = true;
          m_reduce_by_numeric_up_down.Focus();
          break;
        case 2:
          m_reduce_to_numeric_up_down.Enabled = false;
          m_reduce_by_numeric_up_down.Enabled = false;
          break;
        }
        PullValuesFromDialog();
        RecomputePreviewIfShown();
      }

      private void ReduceByNumericStepperOnValueChanged(object sender, EventArgs eventArgs)
      {
        // Get the % value entered into the numeric stepper
        double percent = m_reduce_by_numeric_up_down.Value;

        // Get a new calculated number for the newFacesNumericUpDown control
        int n = PercentMultiply(100.0 - percent, m_face_count);

        // The Reduce to value follows the percent. 40 percent of 1000 faces gives 600.
        if (!this.bReduceAmountSyncing)
        {
          this.bReduceAmountSyncing = true;

          // Set the calculated value to the numeric up down control
          m_reduce_to_numeric_up_down.Value = n;

          this.bReduceAmountSyncing = false;
        }

        PullValuesFromDialog();
        SchedulePreviewRecompute();
      }

      private void ReduceToNumericStepperOnValueChanged(object sender, EventArgs eventArgs)
      {
        // Get the number entered into the numeric stepper
        int n = (int)this.m_reduce_to_numeric_up_down.Value;

        // Convert the value to a % within the total number of faces of the selected mesh
        double percent = 100.0 - FractionToPercent(n, m_face_count);

        // Round the value to the nearest integer
        percent = Math.Round(percent);

        if (!this.bReduceAmountSyncing)
        {
          this.bReduceAmountSyncing = true;

          // Update controls
          m_reduce_by_numeric_up_down.Value = percent;

          this.bReduceAmountSyncing = false;
        }

        PullValuesFromDialog();
        SchedulePreviewRecompute();
      }

      private void OnClosed(object sender, EventArgs eventArgs)
      {
        // In the case that the reduce mesh process is still ongoing (the user clicks the X button to close the reduce mesh dialog mid-way through)
        // the cancel will be triggered here which will exit the mesh reduction done in the ReduceMeshFunction.
        // Since the mesh reduction thread returns a bool if it can reduce a mesh or not, the ReduceMeshFunction will return false, causing the CallUi n ReduceMeshCommand
        // to return a failed result and return from this commands RunCommand early.
        StopPreviewRecomputeTimer();
        // Cancels a reduction still in progress when the window is closed by other means than its
        // buttons, and frees the conduit's materials.
        m_cancellation_token_source?.Cancel();
        this.m_preview_display_conduit.Enabled = false;
        this.m_preview_display_conduit.DisposeMaterials();
      }

      // True when the Reduce button will give back the reduction that the preview is already showing
      private bool PreviewIsCurrent()
      {
        // Compares exactly with the values the preview was made from, including the locked set, so
        // any change means a new reduction.
        return this.m_have_previewed
          && this.m_previewed_reduce_percent == this.ReducePercent
          && this.m_previewed_planar_only == this.PlanarOnly
          && this.m_previewed_keep_grid == this.KeepGrid
          && this.m_previewed_keep_quads == this.KeepQuads
          && this.m_locked_components.Current().Equals(this.m_previewed_locked_components);
      }

      private bool ShowPreview => this.m_preview_check_box?.Checked == true;

      // Tells what the preview currently shows, and whether it still matches the settings
      private void UpdatePreviewLabel()
      {
        if (m_preview_check_box is null || m_preview_status_label is null)
          return;
        bool show_preview = ShowPreview;
        if (!show_preview)
        {
          this.m_preview_status_label.Text = Localization.LocalizeString("Showing the original mesh", 1428);
        }
        else if (false == this.m_have_previewed || !PreviewIsCurrent())
        {
          this.m_preview_status_label.Text = Localization.LocalizeString("Preview is out of date", 1429);
        }
        else
        {
          this.m_preview_status_label.Text = string.Format(System.Globalization.CultureInfo.CurrentCulture, Localization.LocalizeString("Reduced to {0} polygons", 1430), PreviewedPolygonCount().ToString("N0", System.Globalization.CultureInfo.CurrentCulture));
        }
        if (null != this.m_preview_display_conduit)
        {
          this.m_preview_display_conduit.PreviewDisplayType = PreviewDisplayType;

          // The reduced mesh is drawn only when one exists and Preview is on.
          this.m_preview_display_conduit.ShowReducedMesh = show_preview && this.m_have_previewed;
        }
      }

      private void previewDisplayTypeChanged(object sender, EventArgs e)
      {
        this.PreviewDisplayType = (ReduceMeshCommand.ReduceMeshPreviewDisplayType)m_preview_display_type_drop_down.SelectedIndex;
        UpdatePreviewLabel();
        m_doc.Views.Redraw();
      }

      private bool SelectionHasQuads()
      {
        foreach (var object_reference in m_objectSelection)
        {
          Mesh mesh = object_reference?.Mesh();
          if (null != mesh && mesh.Faces.QuadCount > 0)
            return true;
        }
        return false;
      }

      private bool SelectionIsQuadGrid()
      {
        foreach (var object_reference in m_objectSelection)
        {
          Mesh mesh = object_reference?.Mesh();
          if (null == mesh)
            continue;
          if (mesh.Faces.Count > GRID_DETECTION_FACE_LIMIT)
            return true; // Can't afford to work out whether a mesh this big is a quad grid
          if (TryBuildQuadGridCoordinates(mesh, out _, out _, out _, out _))
            return true;
        }
        return false;
      }

      private int PreviewedPolygonCount()
      {
        int count = 0;
        foreach (var mesh in m_mesh_array)
        {
          if (null != mesh)
            count += mesh.Faces.TriangleCount + 2 * mesh.Faces.QuadCount;
        }
        return count;
      }

      // Clicking Preview on or off shows that mode at once, with a fresh reduction started whenever
      // the result on the screen no longer belongs to the current settings
      private void previewCheckBox_CheckedChanged(object sender, EventArgs e)
      {
        // Ignores the change that ComputePreview makes itself when it unchecks the box after a
        // cancelled run.
        if (this.m_generating_preview)
          return;
        PullValuesFromDialog();
        if (ShowPreview && !PreviewIsCurrent())
          StartPreviewOutsideTheCurrentEvent();
        else
        {
          UpdatePreviewLabel();
          m_doc.Views.Redraw();
        }
      }

      private void StartPreviewOutsideTheCurrentEvent()
      {
        ComputePreview();
      }

      // Brings the shown preview up to date with the current settings, and only updates the
      // label when the Preview is off or already current
      private void RecomputePreviewIfShown()
      {
        if (this.m_generating_preview)
        {
          CancelThePreviewInProgressSupersededByTheDialog();
        }
        else if (ShowPreview && !PreviewIsCurrent())
        {
          StartPreviewOutsideTheCurrentEvent();
        }
        else
        {
          UpdatePreviewLabel();
        }
      }

      // Pauses the recompute for a moment after any change to the reduction, so that typing values
      // into the numeric steppers doesn't run a reduction for every value passed on the way.
      private void SchedulePreviewRecompute()
      {
        UpdatePreviewLabel();
        StopPreviewRecomputeTimer();
        // A preview still being generated belongs to the settings being replaced now, and must not
        // go on tying up the controls and the background thread while the user is still typing
        CancelThePreviewInProgressSupersededByTheDialog();
        // The timer starts only when no run is going on. A run in progress restarts itself through
        // the call at the end of ComputePreview.
        if (false == this.m_generating_preview && ShowPreview && !PreviewIsCurrent())
          m_preview_recompute_timer.Start();
      }

      // Does nothing when no preview is in progress. Otherwise cancels the one in progress, marking
      // it as superseded so that the Preview Checkbox is left on
      private void CancelThePreviewInProgressSupersededByTheDialog()
      {
        if (false == this.m_generating_preview || m_cancellation_token_source is null)
        {
          return;
        }
        // Marks the cancel as caused by a settings change, so ComputePreview keeps the Preview box
        // on rather than switching it off.
        m_preview_superseded = true;
        m_cancellation_token_source.Cancel();
      }

      private void previewRecomputeTimerElapsed(object sender, EventArgs e)
      {
        StopPreviewRecomputeTimer();
        RecomputePreviewIfShown();
      }

      private void StopPreviewRecomputeTimer()
      {
        if (m_preview_recompute_timer is not null)
        {
          m_preview_recompute_timer.Stop();
        }
      }

      // ReduceMeshes while this Dialog is up, so that the Reduce Button gives back what's on screen.
      // Does nothing while a preview is already being made
      private void ComputePreview()
      {
        if (this.m_generating_preview)
          return;
        this.m_generating_preview = true;
        this.m_preview_superseded = false;
        StopPreviewRecomputeTimer();

        // What this preview is made of, before the others start changing them
        double reduce_percent = this.ReducePercent;
        bool planar_only = this.PlanarOnly;
        bool keep_grid = this.KeepGrid;
        bool keep_quads = this.KeepQuads;
        ComponentSelection locked_components = m_locked_components.Current().DeepClone();

        // Cleared first, so a cancelled or failed run never counts as a current preview.
        this.m_have_previewed = false;
        // Reduce and Preview are disabled while the run fills the shared mesh array.
        this.DefaultButton.Enabled = false;
        this.m_preview_check_box.Enabled = false;

        m_cancellation_token_source = new CancellationTokenSource();
        // The conduit's id-to-mesh cache points at meshes from the last run and must be cleared
        // before the array is rebuilt.
        this.m_preview_display_conduit.Reset();
        m_mesh_array.Clear();

        if (ReduceMeshFunction(m_doc, m_objectSelection, m_locked_components, m_mesh_array, reduce_percent, planar_only, m_accuracy, keep_grid, keep_quads, true, true, m_cancellation_token_source, m_preview_progress_bar))
        {
          this.m_previewed_reduce_percent = reduce_percent;
          this.m_previewed_planar_only = planar_only;
          this.m_previewed_keep_grid = keep_grid;
          this.m_previewed_keep_quads = keep_quads;
          this.m_previewed_locked_components = locked_components;
          this.m_have_previewed = true;
        }
        else if (!this.m_preview_superseded)
        {
          // The reduction was stopped rather than superseded by a change, so the Preview is switched off
          this.m_preview_check_box.Checked = false;
        }

        this.DefaultButton.Enabled = true;
        this.m_preview_check_box.Enabled = true;
        this.m_generating_preview = false;

        // A change made during the generation may have made the result stale
        SchedulePreviewRecompute();
        m_doc.Views.Redraw();
      }

      private void addLockedButton_Click(object sender, System.EventArgs e)
      {
        this.Enabled = false;
        ReduceMeshCommand.AddLockedMeshPoints(m_doc, m_locked_components);
        this.Enabled = true;
        // Editing the locks by hand ends the link between the crease controls and the last crease
        // frame. A later angle change then won't pop the wrong frame.
        this.m_creases_are_locked = false;
        RecomputePreviewIfShown();
      }

      private void removeLockedButton_Click(object sender, System.EventArgs e)
      {
        this.Enabled = false;
        ReduceMeshCommand.RemoveLockedMeshPoints(m_doc, m_locked_components);
        this.Enabled = true;
        this.m_creases_are_locked = false;
        RecomputePreviewIfShown();
      }

      private void addAllNakedButton_Click(object sender, System.EventArgs e)
      {
        ReduceMeshCommand.LockAllNakedEdgeMeshPoints(m_doc, m_objectSelection, m_locked_components);
        this.m_creases_are_locked = false;
        RecomputePreviewIfShown();
      }

      private void reductionOptionChanged(object sender, EventArgs e)
      {
        PullValuesFromDialog();
        RecomputePreviewIfShown();
      }

      private void creaseOptionChanged(object sender, EventArgs e)
      {
        PullValuesFromDialog();
        if (this.m_creases_are_locked)
        {
          // Replace the locked creases with the ones for the new angle
          this.m_locked_components.Pop();
          ReduceMeshCommand.LockCreaseMeshPoints(m_doc, m_objectSelection, this.m_locked_components, RhinoMath.ToRadians(this.CreaseAngleDegrees), this.CreaseCornersOnly);
        }
        SchedulePreviewRecompute();
      }

      private void creaseCornersChanged(object sender, EventArgs e)
      {
        PullValuesFromDialog();
        if (this.m_creases_are_locked)
        {
          this.m_locked_components.Pop();
          ReduceMeshCommand.LockCreaseMeshPoints(m_doc, m_objectSelection, this.m_locked_components, RhinoMath.ToRadians(this.CreaseAngleDegrees), this.CreaseCornersOnly);
        }
        else if (!ReduceMeshCommand.AnyLockedComponents(m_objectSelection, this.m_locked_components))
        {
          ReduceMeshCommand.LockCreaseMeshPoints(m_doc, m_objectSelection, this.m_locked_components, RhinoMath.ToRadians(this.CreaseAngleDegrees), this.CreaseCornersOnly);
          this.m_creases_are_locked = true;
        }
        RecomputePreviewIfShown();
      }

      private void addCreasesButton_Click(object sender, System.EventArgs e)
      {
        this.CreaseAngleDegrees = m_crease_angle_stepper.Value;
        this.CreaseCornersOnly = m_crease_corners_check_box.Checked.GetValueOrDefault();
        ReduceMeshCommand.LockCreaseMeshPoints(m_doc, m_objectSelection, this.m_locked_components, RhinoMath.ToRadians(this.CreaseAngleDegrees), this.CreaseCornersOnly);
        this.m_creases_are_locked = true;
        RecomputePreviewIfShown();
      }

      private void undoLockedButton_Click(object sender, System.EventArgs e)
      {
        this.m_locked_components.Pop();
        m_doc.Views.Redraw();
        this.m_creases_are_locked = false;
        RecomputePreviewIfShown();
      }

      private void drawLockedCheckBox_CheckedChanged(object sender, System.EventArgs e)
      {
        if (null != this.m_preview_display_conduit)
        {
          this.m_preview_display_conduit.ShowLocked = this.m_draw_locked_check_box.Checked.GetValueOrDefault();
          m_doc.Views.Redraw();
        }
      }

      private void AbortButton_Click(object sender, EventArgs e)
      {
        StopPreviewRecomputeTimer();
        this.m_cancellation_token_source?.Cancel(); // Interrupt the thread running the reduction, if a preview has ever been run
        this.m_preview_display_conduit.Enabled = false;

        Close(false);
      }

      private void DefaultButton_Click(object sender, EventArgs e)
      {
        StopPreviewRecomputeTimer();
        PullValuesFromDialog();
        bool bResult = true;
        // Reducing again would hand back the very mesh that's being drawn, so only reduce once more
        // if the preview is out of date or wasn't shown at all
        if (!PreviewIsCurrent())
        {
          // The dialog is hidden while the final reduction runs, and the result goes into the same
          // mesh array that RunCommand reads.
          Visible = false;

          m_cancellation_token_source = new CancellationTokenSource(); // A fresh CancellationTokenSource for this final reduction
          bResult = ReduceMeshCommand.ReduceMeshFunction(m_doc, m_objectSelection, m_locked_components, m_mesh_array, ReducePercent, PlanarOnly, m_accuracy, KeepGrid, KeepQuads, false, true, m_cancellation_token_source);

          m_preview_display_conduit.Reset();
        }
        // A failed or cancelled final reduction closes with false, which RunCommand treats as a
        // failure.
        Close(bResult);
      }

      private void PullValuesFromDialog()
      {
        if (this.m_radio_button_0.Checked)
        {
          // Reduce to
          int n = (int)m_reduce_to_numeric_up_down.Value;
          // Reduce to: 250 polygons out of 1000 is stored as a 75 percent reduction.
          ReducePercent = 100.0 - FractionToPercent(n, m_face_count);
        }
        else if (this.m_radio_button_1.Checked)
        {
          // Reduce by
          ReducePercent = m_reduce_by_numeric_up_down.Value;
        }
        PlanarOnly = this.m_radio_button_2.Checked;

        if (this.m_radio_button_0.Checked)
        {
          this.RadioButtonChecked = 0;
        }
        else if (this.m_radio_button_1.Checked)
        {
          this.RadioButtonChecked = 1;
        }
        else if (this.m_radio_button_2.Checked)
        {
          this.RadioButtonChecked = 2;
        }

        ShowLocked = this.m_draw_locked_check_box.Checked.GetValueOrDefault() ? true : false;
        if (null != this.m_crease_angle_stepper)
        {
          CreaseAngleDegrees = m_crease_angle_stepper.Value;
        }
        if (null != this.m_crease_corners_check_box)
        {
          CreaseCornersOnly = this.m_crease_corners_check_box.Checked.GetValueOrDefault();
        }
        if (null != this.m_keep_grid_check_box)
        {
          KeepGrid = this.m_keep_grid_check_box.Checked.GetValueOrDefault();
        }
        if (null != this.m_keep_quads_check_box)
        {
          KeepQuads = this.m_keep_quads_check_box.Checked.GetValueOrDefault();
        }
      }
    }

    // This class takes care of visualizing the reduced mesh and the locked vertices. The reduced mesh is shown only after the job of reducing the mesh is finished,
    // and is drawn in place of the original object in the conduit's PreDrawObject event.
    private class DrawMeshPreviewDisplayConduit : Rhino.Display.DisplayConduit
    { 
      // Object Guids
      private readonly RhinoList<Guid> m_guids;

      // Existing
      private readonly RhinoList<Mesh> m_meshes;

      // New
      private readonly Dictionary<Guid, Mesh> m_guid_to_mesh;
      private readonly ComponentSelectionStack m_component_selection;
      public bool ShowLocked { get; set; }
      public bool ShowReducedMesh { get; set; }
      public ReduceMeshPreviewDisplayType PreviewDisplayType { get; set; }

      private readonly Dictionary<Guid, DisplayMaterial> m_shaded_materials = new Dictionary<Guid, DisplayMaterial>();
      private readonly Dictionary<Guid, DisplayMaterial> m_overlay_materials = new Dictionary<Guid, DisplayMaterial>();
      private const double OverlayTransparency = 0.5;

      public DrawMeshPreviewDisplayConduit(RhinoList<Guid> guids, RhinoList<Mesh> meshes, ComponentSelectionStack componentSelection)
      {
        m_guids = guids;
        m_meshes = meshes;
        m_guid_to_mesh = new Dictionary<Guid, Mesh>();
        m_component_selection = componentSelection;
      }

      protected override void DrawOverlay(DrawEventArgs e)
      {
        if (false == this.ShowLocked)
          return;

        // Draw locked topology verts
        foreach (var kvp in m_component_selection.Current())
        { 
          // Check that the object is still in the RhinoDoc to avoid crashes when an object is deleted while the Reduce Mesh dialog (and corresponding preview) are through being used
          Guid uuid = kvp.Key;
          var cis = m_component_selection.Current(uuid);
          RhinoObject rhObject = e.RhinoDoc.Objects.Find(uuid);
          if (null == rhObject)
            continue;


          MeshObject selected_mesh = rhObject as MeshObject;
          if (null == selected_mesh)
            continue;

          Mesh mesh_geometry = selected_mesh.MeshGeometry;
          MeshTopologyVertexList topvs = mesh_geometry.TopologyVertices;
          if(null == topvs || null == cis)
            continue;

        
          foreach(var ci in cis)
          { 
            if (ci.ComponentIndexType != ComponentIndexType.MeshTopologyVertex || ci.Index < 0 || ci.Index >= topvs.Count)
              continue;

            Point3d topv_pt = TopologyVertexPoint(mesh_geometry, topvs, ci.Index);
            float pRadius = e.Display.DisplayPipelineAttributes.PointRadius - 1;
            Rhino.Display.PointStyle pStyle = e.Display.DisplayPipelineAttributes.PointStyle;
            e.Display.DrawPoint(topv_pt, pStyle, pRadius, System.Drawing.Color.Red);
          }
        }
      }

      protected override void PreDrawObject(DrawObjectEventArgs e)
      {
        if (false == this.ShowReducedMesh)
          return;
        // Nothing to draw before the first reduced meshes exist
        if (m_meshes.Count == 0)
          return;
        // Meshes found once are cached by id so later frames skip the search. Reset clears the
        // cache when the array is rebuilt.
        if (m_guid_to_mesh.ContainsKey(e.RhinoObject.Id))
        {
          e.DrawObject = false;
          DrawPreviewMesh(m_guid_to_mesh[e.RhinoObject.Id], e);
          return;
        }

        // The id list and the mesh array share indices, and null entries are skipped so the
        // original object is drawn instead.
        for (int i = 0; i < m_meshes.Count && i < m_guids.Count; i++)
        {
          if (null != m_meshes[i])
          {
            Guid uuid = m_guids[i];
            if (uuid == e.RhinoObject.Id)
            {
              if (i < m_meshes.Count)
                m_guid_to_mesh.Add(uuid, m_meshes[i]);
              e.DrawObject = false;
              DrawPreviewMesh(m_meshes[i], e);

              return;
            }
          }
        }
      }

      // The reduced mesh stands for the original, so uses the original's material when the original
      // has one, and a neutral grey when it has none
      private DisplayMaterial PreviewMaterial(RhinoObject rhinoObject, bool transparent)
      {
        // Opaque and transparent materials are kept in separate caches because they differ only in
        // transparency. Both are freed in DisposeMaterials.
        var cache = transparent ? m_overlay_materials : m_shaded_materials;
        if (false == cache.TryGetValue(rhinoObject.Id, out DisplayMaterial material))
        {
          Rhino.DocObjects.Material document_material = rhinoObject.GetMaterial(true);
          material = null != document_material ? new DisplayMaterial(document_material)
                                               : new DisplayMaterial(Colors.LightGrey.ToSystemDrawing());
          if (transparent)
            material.Transparency = OverlayTransparency;
          cache[rhinoObject.Id] = material;
        }
        return material;
      }

      private void DrawPreviewMesh(Rhino.Geometry.Mesh mesh, DrawObjectEventArgs e)
      {
        switch (PreviewDisplayType)
        {
        case ReduceMeshPreviewDisplayType.Wireframe:
          e.Display.DrawMeshWires(mesh, e.RhinoObject.Attributes.DrawColor(e.RhinoDoc));
          break;

        case ReduceMeshPreviewDisplayType.Shaded:
          e.Display.DrawMeshShaded(mesh, PreviewMaterial(e.RhinoObject, false));
          break;

        case ReduceMeshPreviewDisplayType.GhostedOverOriginal:
          DrawGhostedOverOriginal(mesh, e);
          break;

        default:
          e.Display.DrawMeshShaded(mesh, PreviewMaterial(e.RhinoObject, true));
          e.Display.DrawMeshWires(mesh, e.RhinoObject.Attributes.DrawColor(e.RhinoDoc));
          break;
        }
      }

      // The original's wires, with the reduced mesh drawn transparent over them and outlined in its
      // own wires, so that the change being made can be seen against what it's being made of
      private void DrawGhostedOverOriginal(Rhino.Geometry.Mesh reducedMesh, DrawObjectEventArgs e)
      {
        if (e.RhinoObject is MeshObject original_mesh)
          e.Display.DrawMeshWires(original_mesh.MeshGeometry, System.Drawing.Color.White);

        // The transparent mesh writes no depth, so the original's wires behind it stay visible.
        e.Display.PushDepthWriting(false);
        e.Display.DrawMeshShaded(reducedMesh, PreviewMaterial(e.RhinoObject, true));
        e.Display.PopDepthWriting();

        // The reduced mesh's wires are pushed towards the camera so that they outline the result
        var previous_z_bias = e.Display.ZBiasMode;
        e.Display.ZBiasMode = ZBiasMode.TowardsCamera;
        e.Display.DrawMeshWires(reducedMesh, e.RhinoObject.Attributes.DrawColor(e.RhinoDoc));
        // The previous bias is restored so later drawing is not shifted.
        e.Display.ZBiasMode = previous_z_bias;
      }

      internal void Reset()
      {
        m_guid_to_mesh.Clear();
      }

      internal void DisposeMaterials()
      {
        foreach (DisplayMaterial material in m_shaded_materials.Values)
          material.Dispose();
        foreach (DisplayMaterial material in m_overlay_materials.Values)
          material.Dispose();
        m_shaded_materials.Clear();
        m_overlay_materials.Clear();
      }
    }
    #endregion

    private class ReduceMeshProgressReporter : Progress<double>
    {
      [CLSCompliant(false)]
      public uint DocSerialNumber { get; set;}
      public ProgressBar DialogProgressBar { get; set; }
      private bool m_meter_is_up;
      private bool m_status_meter_is_up;

      public int ObjectCount { get; set; }
      public int CurrentObjectIndex { get; set; }
      public int CurrentObjectFaceCount { get; set; }
      public int CurrentObjectDesiredFaceCount { get; set; }
      public int CumulativeFacesReduced { get; set; }
      public int OriginalTotalFaceCount { get; set; }
      public int TotalDesiredFaceCount { get; set; }

      public int FailedReductionCount { get; set; }
      public bool PlanarOnly { get; set; } // Planar only progress is based on counting whole objects (and can't know the end result's face count)

      public ReduceMeshProgressReporter()
      {
        ObjectCount = 0;
        CurrentObjectIndex = 0;
        CurrentObjectFaceCount = 0;
        CurrentObjectDesiredFaceCount = 0;
        CumulativeFacesReduced = 0;
        OriginalTotalFaceCount = 0;
        TotalDesiredFaceCount = 0;
        FailedReductionCount = 0;
        PlanarOnly = false;
        ProgressChanged += OnProgressChanged;
      }

      public void Begin()
      {
        m_shown_percentage = -1;
        // The status bar meter may fail to appear. It is then never updated or hidden, while the
        // dialog bar is still used.
        m_status_meter_is_up = StatusBar.ShowProgressMeter(DocSerialNumber, 0, 100, Localization.LocalizeString("Reducing mesh", 1434), true, true) > 0;
        m_meter_is_up = true;
        if (null != DialogProgressBar)
        {
          DialogProgressBar.Value = 0;
          DialogProgressBar.Visible = true;
        }
      }

      public void End()
      {
        // End runs once per Begin, even from the finally block after a cancel.
        if (false == m_meter_is_up)
          return;
        if (m_status_meter_is_up)
          StatusBar.HideProgressMeter(DocSerialNumber);

        if (null != DialogProgressBar)
          DialogProgressBar.Visible = false;
        m_meter_is_up = false;
        m_shown_percentage = -1;
      }

      private int OverallPercentage(int currentObjectPercentage)
      {
        if (ObjectCount <= 1)
          return currentObjectPercentage;

        if (PlanarOnly)
        {
          // Planar reduction can't know how many faces each object will end up with, so progress
          // is a share of the objects passed
          return (int)Math.Round(100.0 * (CurrentObjectIndex + currentObjectPercentage / 100.0) / ObjectCount);
        }

        // An overall face weighted percentage
        int total = OriginalTotalFaceCount - TotalDesiredFaceCount;
        // A target that removes nothing falls back to the current object's own progress.
        if (total <= 0)
          return currentObjectPercentage;
        int reduced = CumulativeFacesReduced + PercentMultiply(currentObjectPercentage, CurrentObjectFaceCount - CurrentObjectDesiredFaceCount);
        return (int)Math.Round(100.0 * reduced / total);
      }

      private string ProgressLabel()
      {
        if (FailedReductionCount > 0)
        {
          if (ObjectCount <= 1)
            return string.Format(CultureInfo.CurrentCulture, Localization.LocalizeString("Reducing mesh, Failed reductions: {0}", 1460), FailedReductionCount);
          return string.Format(CultureInfo.CurrentCulture, Localization.LocalizeString("Reducing mesh {0} of {1}, Failed reductions: {2}", 1459), CurrentObjectIndex + 1, ObjectCount, FailedReductionCount);
        }

        if (ObjectCount <= 1)
          return Localization.LocalizeString("Reducing mesh", 1436);
        return string.Format(CultureInfo.CurrentCulture, Localization.LocalizeString("Reducing mesh {0} of {1}", 1435), CurrentObjectIndex + 1, ObjectCount);
      }

    private int m_shown_percentage = -1;

    private void OnProgressChanged(object sender, double current_object_fraction_complete)
      {
        int current_object_percentage = (int)Math.Round(100.0 * current_object_fraction_complete);
        // Reports that arrive after End are ignored.
        if (false == m_meter_is_up)
          return;

        int percentage = Math.Max(0, Math.Min(100, OverallPercentage(current_object_percentage)));
        // Unchanged percentages are skipped, so the status bar and dialog are not redrawn for
        // every small step.
        if (percentage == m_shown_percentage)
          return;
        m_shown_percentage = percentage;

        if (m_status_meter_is_up)
          StatusBar.UpdateProgressMeter(DocSerialNumber, ProgressLabel(), percentage, true);
        if (null != DialogProgressBar)
          DialogProgressBar.Value = percentage;
      }
    }
  }
}
