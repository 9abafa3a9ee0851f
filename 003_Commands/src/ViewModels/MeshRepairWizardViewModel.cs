/*
 * Drives a three-page mesh repair wizard for one document: page 0 picks and checks a mesh, page 1
 * repairs ticked defects, page 2 runs mesh commands by script. The mesh is found by object id and
 * the document by runtime serial each time, so either may be gone and every action first checks
 * for null. Each check fills m_check and ticks the boxes for defects with counts above zero; each
 * change first pushes a copy of the old mesh on m_undo. Picking a new mesh empties that stack, so
 * Undo never brings back a different mesh's geometry.
 */
using System;
using System.Collections.Generic;
using Commands.Commands;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The Mesh Repair wizard's model, one per document: page 0 checks a mesh, page 1 repairs the
  /// defects found (each by its check box), page 2 runs the advanced mesh tools on it. Every change
  /// made here keeps the mesh it replaced, so Undo puts it back.
  /// </summary>
  class MeshRepairWizardViewModel : ViewModel
  {
    /// <summary>
    /// Only the serial is kept; Doc looks the document up on each use and gives null once it is
    /// closed.
    /// </summary>
    readonly uint m_docserial;
    /// <summary>
    /// Copies of the mesh before each repair or tool run, newest on top; one Undo pops one entry.
    /// </summary>
    readonly Stack<Mesh> m_undo = new Stack<Mesh>();
    /// <summary>
    /// Null before any check or after the mesh has vanished; Repair and Next stay disabled while it
    /// is null.
    /// </summary>
    CRhCheckMeshOutput m_check;
    Guid m_mesh_id = Guid.Empty;
    int m_current_panel_index;
    string m_text_area_text = Localization.LocalizeString("Select a mesh and click Check Mesh.", 1233);
    bool m_degenerate, m_zero_length, m_duplicate, m_non_manifold, m_normals, m_disjoint, m_unify;

    /// <summary>The advanced tools of page 2, in the order of their buttons' help commands.</summary>
    static readonly string[] g_tools = { "MatchMeshEdge", "DeleteMeshFaces", "PatchSingleFace", "FillMeshHole", "FillMeshHoles", "SplitMeshEdge", "SwapMeshEdge", "RebuildMesh", "AlignMeshVertices" };

    /// <summary>
    /// ToolCommand(n) and HelpCommand(n) index g_tools, so the numbers passed here must match that
    /// array's order.
    /// </summary>
    public MeshRepairWizardViewModel(uint documentRuntimeSerialNumber)
    {
      m_docserial = documentRuntimeSerialNumber;
      CheckMeshCommand = new RelayCommand(CheckMesh);
      RepairMeshCommand = new RelayCommand(RepairMesh);
      UndoCommand = new RelayCommand(Undo);
      // Next and Back clamp to pages 0..2; Next on page 2 sets 2 again, SetProperty reports no
      // change, and no event fires.
      NextCommand = new RelayCommand(() => CurrentPanelIndex = Math.Min(CurrentPanelIndex + 1, 2));
      BackCommand = new RelayCommand(() => CurrentPanelIndex = Math.Max(CurrentPanelIndex - 1, 0));
      FinishCommand = new RelayCommand(Finish);
      P2MergeMeshEdgeCmd = ToolCommand(0);
      P2DeleteFacesCmd = ToolCommand(1);
      P2PatchFaceCmd = ToolCommand(2);
      P2FillHoleCmd = ToolCommand(3);
      P2FillAllHolesCmd = ToolCommand(4);
      P2SplitEdgeCmd = ToolCommand(5);
      P2SwapEdgeCmd = ToolCommand(6);
      P2RebuildMeshCmd = ToolCommand(7);
      P2AlignMeshVerticesCmd = ToolCommand(8);
      P2HelpCmd0 = HelpCommand(0);
      P2HelpCmd1 = HelpCommand(1);
      P2HelpCmd2 = HelpCommand(2);
      P2HelpCmd3 = HelpCommand(3);
      P2HelpCmd4 = HelpCommand(4);
      P2HelpCmd5 = HelpCommand(5);
      P2HelpCmd6 = HelpCommand(6);
      P2HelpCmd7 = HelpCommand(7);
      P2HelpCmd8 = HelpCommand(8);
    }

    RhinoDoc Doc => RhinoDoc.FromRuntimeSerialNumber(m_docserial);

    /// <summary>The mesh object checked last.</summary>
    public Guid MeshId => m_mesh_id;

    /// <summary>The result of the last check, or null before one.</summary>
    public CRhCheckMeshOutput CheckOutput => m_check;

    #region Pages
    public event EventHandler CurrentPanelIndexChanged;

    public int CurrentPanelIndex
    {
      get => m_current_panel_index;
      set
      {
        // CurrentPanelIndexChanged is raised only when the page really changes.
        if (SetProperty(value, ref m_current_panel_index))
          CurrentPanelIndexChanged?.Invoke(this, EventArgs.Empty);
      }
    }

    public RelayCommand NextCommand { get; }
    public RelayCommand BackCommand { get; }
    public RelayCommand FinishCommand { get; }

    void Finish()
    {
      // Going back to page 0 before closing means the panel opens on the check page next time.
      CurrentPanelIndex = 0;
      Panels.ClosePanel(UI.MeshRepair.MeshRepairPanel.PanelId);
    }
    #endregion

    #region Check and repair
    public string TextAreaText { get => m_text_area_text; set => SetProperty(value, ref m_text_area_text); }

    public bool CheckButtonEnabled => true;
    /// <summary>
    /// Repair needs both a finished check and at least one ticked defect; each box setter raises a
    /// change of this property so the button follows.
    /// </summary>
    public bool RepairMeshBtnEnabled => m_check != null && (DegererateFacesChecked || ZeroLengthEdgesChecked || DuplicateFacesChecked || NonManifoldEdgesChecked || InconsistentNormalsChecked || DisjointChecked);
    public bool NextButtonEnabled => m_check != null;
    public bool UndoButtonEnabled => m_undo.Count > 0;

    public RelayCommand CheckMeshCommand { get; }
    public RelayCommand RepairMeshCommand { get; }
    public RelayCommand UndoCommand { get; }

    public string DegenerateFacesText => Count("Cull {0} degenerate faces", 1234, m_check?.TotalDegenerateFaceCt);
    public string ZeroLengthEdgesText => Count("Collapse {0} zero length edges", 1235, m_check?.TotalExtremelyShortEdgesCt);
    public string DuplicateFacesText => Count("Delete {0} duplicate faces", 1236, m_check?.TotalDuplicateFaceCt);
    public string NonManifoldEdgesText => Count("Extract faces on {0} non-manifold edges", 1237, m_check?.TotalNonManifoldEdgeCt);
    public string InconsistentNormalsText => Count("Unify {0} inconsistent face normals", 1238, m_check?.TotalRandomFaceNormalCt);
    public string DisjointPiecesText => Count("Split {0} disjoint pieces", 1239, m_check?.TotalDisjointMeshCt);

    /// <summary>
    /// A missing count shows as 0, so before any check the first line reads "Cull 0 degenerate
    /// faces".
    /// </summary>
    static string Count(string format, int id, int? count) { return string.Format(Localization.LocalizeString(format, id), count ?? 0); }

    public bool DegererateFacesChecked { get => m_degenerate; set { if (SetProperty(value, ref m_degenerate)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }
    public bool ZeroLengthEdgesChecked { get => m_zero_length; set { if (SetProperty(value, ref m_zero_length)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }
    public bool DuplicateFacesChecked { get => m_duplicate; set { if (SetProperty(value, ref m_duplicate)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }
    public bool NonManifoldEdgesChecked { get => m_non_manifold; set { if (SetProperty(value, ref m_non_manifold)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }
    public bool InconsistentNormalsChecked { get => m_normals; set { if (SetProperty(value, ref m_normals)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }
    public bool DisjointChecked { get => m_disjoint; set { if (SetProperty(value, ref m_disjoint)) RaisePropertyChanged(nameof(RepairMeshBtnEnabled)); } }

    /// <summary>Asks for the mesh (or takes the selected one) and checks it.</summary>
    void CheckMesh()
    {
      var doc = Doc;
      if (doc == null)
        return;
      var rc = RhinoGet.GetOneObject(Localization.LocalizeString("Select mesh to check", 1240), false, ObjectType.Mesh, out var objref);
      // A cancelled pick or a non-mesh leaves the previous mesh, check and undo stack untouched.
      if (rc != Rhino.Commands.Result.Success || objref?.Mesh() == null)
        return;
      m_mesh_id = objref.ObjectId;
      // The undo stack belongs to one mesh, so picking a mesh starts it empty.
      m_undo.Clear();
      Check();
    }

    /// <summary>
    /// Null when the object was deleted, is no longer a mesh, or the document is gone.
    /// </summary>
    Mesh CurrentMesh => Doc?.Objects.FindId(m_mesh_id)?.Geometry as Mesh;

    /// <summary>Checks the current mesh and shows the findings: the page 1 boxes are ticked for the defects found.</summary>
    void Check()
    {
      var mesh = CurrentMesh;
      // A vanished mesh drops the old result and prompt text, so Repair and Next disable.
      if (mesh == null)
      {
        m_check = null;
        TextAreaText = Localization.LocalizeString("Select a mesh and click Check Mesh.", 1233);
      }
      else
      {
        m_check = new CRhCheckMeshOutput();
        var log = new TextLog();
        log.Print(string.Format(Localization.LocalizeString("Mesh with {0} vertices and {1} faces.\n", 1241), mesh.Vertices.Count, mesh.Faces.Count));
        // The check fills m_check's parameters in place through the ref argument, and the counts
        // read below come from that same object.
        mesh.Check(log, ref m_check.MeshCheckParameters);
        TextAreaText = log.ToString();
      }
      // A lifted comparison with null gives false, so without a check every box is cleared.
      DegererateFacesChecked = m_check?.TotalDegenerateFaceCt > 0;
      ZeroLengthEdgesChecked = m_check?.TotalExtremelyShortEdgesCt > 0;
      DuplicateFacesChecked = m_check?.TotalDuplicateFaceCt > 0;
      NonManifoldEdgesChecked = m_check?.TotalNonManifoldEdgeCt > 0;
      InconsistentNormalsChecked = m_check?.TotalRandomFaceNormalCt > 0;
      DisjointChecked = m_check?.TotalDisjointMeshCt > 0;
      // The count texts and button states are computed, so their changes are raised by hand after
      // each check.
      foreach (var name in new[] { nameof(DegenerateFacesText), nameof(ZeroLengthEdgesText), nameof(DuplicateFacesText), nameof(NonManifoldEdgesText),
                                   nameof(InconsistentNormalsText), nameof(DisjointPiecesText), nameof(RepairMeshBtnEnabled), nameof(NextButtonEnabled), nameof(UndoButtonEnabled) })
        RaisePropertyChanged(name);
    }

    /// <summary>Repairs the ticked defects of the checked mesh, then checks it again.</summary>
    void RepairMesh()
    {
      var doc = Doc;
      var mesh = CurrentMesh;
      if (doc == null || mesh == null)
        return;
      // Repairs work on a copy; the document mesh changes only in Replace, after the old one is
      // saved for Undo.
      var repaired = mesh.DuplicateMesh();
      if (ZeroLengthEdgesChecked)
        repaired.Vertices.CombineIdentical(true, true);
      // Culling also runs for zero-length edges, since merging coincident vertices can leave faces
      // with repeated corners.
      if (DegererateFacesChecked || ZeroLengthEdgesChecked)
        repaired.Faces.CullDegenerateFaces();
      if (DuplicateFacesChecked)
        repaired.Faces.ExtractDuplicateFaces();
      if (NonManifoldEdgesChecked)
        repaired.ExtractNonManifoldEdges(true);
      if (InconsistentNormalsChecked)
        repaired.UnifyNormals();
      Mesh[] pieces = null;
      if (DisjointChecked)
      {
        // With several pieces the first one replaces the mesh and the rest are added below; a
        // single piece leaves the mesh as it is and adds nothing.
        pieces = repaired.SplitDisjointPieces();
        if (pieces.Length > 1)
          repaired = pieces[0];
      }
      // Compact runs once after every step, tidying whatever the repairs removed before the mesh
      // goes back into the document.
      repaired.Compact();
      Replace(doc, repaired);
      if (pieces != null)
      {
        // The other pieces become objects of their own, with the attributes of the mesh.
        var attributes = doc.Objects.FindId(m_mesh_id)?.Attributes;
        // Each extra piece takes its own copy of the original object's attributes, starting from
        // index 1 because piece 0 took the object's place.
        for (int i = 1; i < pieces.Length; i++)
          doc.Objects.AddMesh(pieces[i], attributes?.Duplicate());
      }
      doc.Views.Redraw();
      // Checking again refreshes the counts and boxes, so a second Repair acts on what is left.
      Check();
    }

    void Replace(RhinoDoc doc, Mesh mesh)
    {
      // The current mesh is copied before the replace, so the stack holds the geometry as it was;
      // callers make sure it is not null.
      m_undo.Push(CurrentMesh.DuplicateMesh());
      doc.Objects.Replace(m_mesh_id, mesh);
    }

    /// <summary>Puts back the mesh as it was before the last change made here.</summary>
    void Undo()
    {
      var doc = Doc;
      // Nothing happens when the stack is empty or the mesh is gone, so a popped entry always goes
      // back onto the same object.
      if (doc == null || m_undo.Count == 0 || CurrentMesh == null)
        return;
      doc.Objects.Replace(m_mesh_id, m_undo.Pop());
      doc.Views.Redraw();
      Check();
    }
    #endregion

    #region Advanced repair tools
    public string P2ChkUnifyMeshNormalsTxt => Localization.LocalizeString("Unify normals after each tool", 1242);
    public bool P2ChkUnifyMeshNormalsChecked { get => m_unify; set => SetProperty(value, ref m_unify); }

    public RelayCommand P2MergeMeshEdgeCmd { get; }
    public RelayCommand P2DeleteFacesCmd { get; }
    public RelayCommand P2PatchFaceCmd { get; }
    public RelayCommand P2FillHoleCmd { get; }
    public RelayCommand P2FillAllHolesCmd { get; }
    public RelayCommand P2SplitEdgeCmd { get; }
    public RelayCommand P2SwapEdgeCmd { get; }
    public RelayCommand P2RebuildMeshCmd { get; }
    public RelayCommand P2AlignMeshVerticesCmd { get; }
    public RelayCommand P2HelpCmd0 { get; }
    public RelayCommand P2HelpCmd1 { get; }
    public RelayCommand P2HelpCmd2 { get; }
    public RelayCommand P2HelpCmd3 { get; }
    public RelayCommand P2HelpCmd4 { get; }
    public RelayCommand P2HelpCmd5 { get; }
    public RelayCommand P2HelpCmd6 { get; }
    public RelayCommand P2HelpCmd7 { get; }
    public RelayCommand P2HelpCmd8 { get; }

    /// <summary>Runs the mesh tool on the checked mesh (selected for it), then checks the mesh again.</summary>
    RelayCommand ToolCommand(int tool)
    {
      return new RelayCommand(() =>
      {
        var doc = Doc;
        if (doc == null)
          return;
        // Selecting the mesh alone first lets the scripted command act on it as a preselected
        // object.
        if (CurrentMesh != null)
        {
          doc.Objects.UnselectAll();
          doc.Objects.Select(m_mesh_id);
        }
        var before = CurrentMesh?.DuplicateMesh();
        // The leading underscore runs the command by its English name; the returned flag counts as
        // a change to the mesh.
        bool changed = RhinoApp.RunScript("_" + g_tools[tool], false);
        var mesh = CurrentMesh;
        if (mesh != null && P2ChkUnifyMeshNormalsChecked)
        {
          var unified = mesh.DuplicateMesh();
          // The unify option applies after every tool; its change is merged into the same undo
          // step, so one Undo reverses both.
          if (unified.UnifyNormals())
            changed |= doc.Objects.Replace(m_mesh_id, unified);
        }
        // A copy is pushed only if something changed and the mesh existed before and after, so
        // Undo never replaces a deleted object.
        if (changed && before != null && CurrentMesh != null)
          m_undo.Push(before);
        Check();
      });
    }

    static RelayCommand HelpCommand(int tool)
    {
      // The help page comes from the lower-cased tool name, for example "FillMeshHole" gives
      // "commands/fillmeshhole.htm".
      return new RelayCommand(() => RhinoHelp.Show("commands/" + g_tools[tool].ToLowerInvariant() + ".htm"));
    }
    #endregion
  }
}
