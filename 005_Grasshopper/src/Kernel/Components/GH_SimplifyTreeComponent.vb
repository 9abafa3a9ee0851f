Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Linq
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Represents the GH_SimplifyTreeComponent object.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent_OBSOLETE
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_SimplifyTreeComponent class.
    ''' </summary>
    Public Sub New()
      ' This is the hidden predecessor of GH_SimplifyTreeComponent. GH_SimplifyComponentUpgrader
      ' swaps it out by matching the GUIDs of the two classes.
      MyBase.New("Simplify Tree", "Simplify", "Simplify a tree by removing the overlap shared amongst all branches.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Tree to simplify.", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Simplified tree.", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      DA.DisableGapLogic()

      ' The whole tree is handled on the first iteration. Later iterations return so the output is
      ' not built again.
      If (DA.Iteration > 0) Then
        Exit Sub
      End If

      Dim [IN] As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim GR As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))
      GR.Clear()

      ' An empty input leaves the output cleared and empty.
      If ([IN].IsEmpty) Then
        Exit Sub
      End If

      ' A single branch always ends up at {0}, whatever its path. For example, {3;5} becomes {0}.
      If ([IN].PathCount = 1) Then
        GR.MergeStructure([IN])
        GR.Flatten(New GH_Path(0))
        Exit Sub
      End If

      ' The indices are copied into editable lists, so stripping them changes only PP and not the
      ' paths of [IN].
      Dim PP As New List(Of List(Of Integer))()
      For P As Integer = 0 To [IN].PathCount - 1
        Dim pLocal As New List(Of Integer)()
        pLocal.AddRange([IN].Paths(P).Indices)
        PP.Add(pLocal)
      Next

      ' Each pass strips the first index when every path starts with the same value. It stops as
      ' soon as any path has only one index left, so no path ever becomes empty. For example,
      ' {0;1;0} and {0;2;1} become {1;0} and {2;1}, and then stop because 1 and 2 differ.
      Do
        Dim C1 As Integer = -1
        For Each pLocal As List(Of Integer) In PP
          If (pLocal.Count = 1) Then GoTo finish
          If (C1 < 0) Then
            C1 = pLocal(0)
          ElseIf (C1 <> pLocal(0)) Then
            GoTo finish
          End If
        Next

        For Each pLocal As List(Of Integer) In PP
          pLocal.RemoveAt(0)
        Next
      Loop

finish:

      ' PP(P) still lines up with [IN].Branches(P). Removing a prefix that all paths share keeps
      ' distinct paths distinct, so each branch lands at its own path.
      For P As Integer = 0 To PP.Count - 1
        Dim pLocal As New GH_Path(PP(P).ToArray())
        GR.AppendRange([IN].Branches(P), pLocal)
      Next

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{06B3086C-1E9D-41c2-BCFC-BB843156196E}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Simplify a tree by removing the overlap shared amongst all branches. Imagine a tree with six branches: <BR><BR>" & Environment.NewLine & _
                "A = {0;1;0}<BR>" & Environment.NewLine & _
                "B = {0;1;1}<BR>" & Environment.NewLine & _
                "C = {0;1;2}<BR>" & Environment.NewLine & _
                "D = {0;2;0}<BR>" & Environment.NewLine & _
                "E = {0;2;1}<BR>" & Environment.NewLine & _
                "F = {0;3;0}<BR><BR>" & Environment.NewLine & _
                "As you can see all these branches share the same first index (0). Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" & Environment.NewLine & _
                "A = {1;0}<BR>" & Environment.NewLine & _
                "B = {1;1}<BR>" & Environment.NewLine & _
                "C = {1;2}<BR>" & Environment.NewLine & _
                "D = {2;0}<BR>" & Environment.NewLine & _
                "E = {2;1}<BR>" & Environment.NewLine & _
                "F = {3;0}<BR><BR>" & Environment.NewLine & _
                "Overlap is only valid if it is continuous from the first index in the path. " & _
                "For example, if all the branches also happened to have the same final index, it would not count as an overlap since they differ before that final index."
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Represents the GH_SimplifyTreeComponent object.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_SimplifyTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Simplify Tree", "Simplify", "Simplify a data tree by removing the overlap shared amongst all branches.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to simplify.", GH_ParamAccess.tree)
      pManager.AddBooleanParameter("Front", "F", "Limit path collapse to indices at the start of the path only.", GH_ParamAccess.item, False)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Simplified data tree.", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      DA.DisableGapLogic()

      If (DA.Iteration > 0) Then
        Exit Sub
      End If

      Dim [IN] As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      ' Simplify works in place on the tree it is called on, so it runs on a duplicate rather than
      ' on the input parameter's data.
      [IN] = [IN].ShallowDuplicate()

      Dim front As Boolean = False
      ' Without a Front value the method returns before any output is set.
      If Not DA.GetData(Of Boolean)(1, front) Then
        Exit Sub
      End If

      ' Front defaults to False, which collapses overlaps anywhere in the path. True limits
      ' collapse to leading indices only.
      Dim mode As GH_SimplificationMode = GH_SimplificationMode.CollapseAllOverlaps
      If (front) Then
        mode = GH_SimplificationMode.CollapseLeadingOverlaps
      End If
      [IN].Simplify(mode)
      DA.SetDataTree(0, [IN])
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1303DA7B-E339-4e65-A051-82C4DCE8224D}")
      End Get
    End Property

    Public Overrides Sub AddedToDocument(document As GH_Document)
      MyBase.AddedToDocument(document)
    End Sub
    Public Overrides Sub RemovedFromDocument(document As GH_Document)
      MyBase.RemovedFromDocument(document)
    End Sub
    Public Overrides Sub MovedBetweenDocuments(oldDocument As GH_Document, newDocument As GH_Document)
      MyBase.MovedBetweenDocuments(oldDocument, newDocument)
    End Sub

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Simplify a tree by removing the overlap shared amongst all branches. Imagine a tree with six branches: <BR><BR>" & Environment.NewLine & _
                "A = {0;1;0}<BR>" & Environment.NewLine & _
                "B = {0;1;1}<BR>" & Environment.NewLine & _
                "C = {0;1;2}<BR>" & Environment.NewLine & _
                "D = {0;2;0}<BR>" & Environment.NewLine & _
                "E = {0;2;1}<BR>" & Environment.NewLine & _
                "F = {0;3;0}<BR><BR>" & Environment.NewLine & _
                "As you can see all these branches share the same first index (0). Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" & Environment.NewLine & _
                "A = {1;0}<BR>" & Environment.NewLine & _
                "B = {1;1}<BR>" & Environment.NewLine & _
                "C = {1;2}<BR>" & Environment.NewLine & _
                "D = {2;0}<BR>" & Environment.NewLine & _
                "E = {2;1}<BR>" & Environment.NewLine & _
                "F = {3;0}<BR><BR>"
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Upgrader from GH_SimplifyTreeComponent_OBSOLETE to GH_SimplifyTreeComponent. Its two GUIDs
  ''' must equal the ComponentGuid values of those classes.
  ''' </summary>
  Public Class GH_SimplifyComponentUpgrader
    Implements IGH_UpgradeObject

    Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        Return New Guid("{06B3086C-1E9D-41c2-BCFC-BB843156196E}")
      End Get
    End Property
    Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        Return New Guid("{1303DA7B-E339-4e65-A051-82C4DCE8224D}")
      End Get
    End Property

    ReadOnly Property Version As DateTime Implements IGH_UpgradeObject.Version
      Get
        Return New DateTime(2011, 12, 5, 20, 55, 0)
      End Get
    End Property

    Function Upgrade(target As IGH_DocumentObject, document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade

      ' Anything that is not a component, or a swap that fails, returns Nothing and nothing is
      ' upgraded.
      Dim tar As IGH_Component = TryCast(target, IGH_Component)
      If (tar Is Nothing) Then
        Return Nothing
      End If
      Dim newComp As IGH_Component = GH_UpgradeUtil.SwapComponents(tar, UpgradeTo)
      If (newComp Is Nothing) Then
        Return Nothing
      End If

      ' The obsolete component only ever stripped leading indices, so the Front input is set to
      ' True to keep that behaviour after the upgrade. Its name, nickname and description are the
      ' same as in RegisterInputParams of the new class.
      Dim p As New Param_Boolean
      p.Name = "Front"
      p.NickName = "F"
      p.Description = "Limit path collapse to indices at the start of the path only."
      p.SetPersistentData(True)
      newComp.Params.RegisterInputParam(p)

      Return newComp
    End Function
  End Class
End Namespace
