' Defines Grasshopper components that restructure data trees or group geometry. Two Explode Tree
' components copy each branch of an input tree to its own output. The hidden one grows outputs
' through IGH_VarParamComponent; the listed one uses IGH_VariableParameterComponent and adds a
' menu item that sizes the outputs to the branch count. GH_UpgradeExplodeComponent maps the first
' component's identifier onto the second. Flip Matrix transposes a tree whose paths differ at one
' index, Shift Paths drops leading or trailing path indices, and two group components build or
' edit GH_GeometryGroup values.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters


Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Its hidden exposure keeps it off the toolbar. Its ComponentGuid equals UpgradeFrom in
  ''' GH_UpgradeExplodeComponent, which swaps it for GH_ExplodeTreeComponent.
  ''' </summary>
  Public Class GH_ExplodeTreeComponent_OBSOLETE
    Inherits GH_Component
    Implements Grasshopper.Kernel.IGH_VarParamComponent

#Region " Constructor "
    Public Sub New()
      MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Sets", "Tree")
    End Sub
#End Region

#Region " Registration "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to explode", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Branch 0", "0", "First branch in tree", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Branch 1", "1", "Second branch in tree", GH_ParamAccess.tree)
      ' The component starts with two outputs whose nicknames cannot be edited, the same state
      ' ParametersModified restores after outputs change.
      pManager(0).MutableNickName = False
      pManager(1).MutableNickName = False
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{8A470A35-D673-4779-A65E-BA95765E59E4}")
      End Get
    End Property
#End Region

#Region " Solve Instance "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()
      ' The first iteration fills every output from the whole input tree, so later iterations have
      ' nothing to do.
      If (DA.Iteration > 0) Then
        Exit Sub
      End If

      Dim tree As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      If tree Is Nothing Then Exit Sub
      If tree.IsEmpty Then Exit Sub

      ' Extra branches are only reported. The loop below stops at the smaller of the output count
      ' and the branch count: with 3 branches and 2 outputs, branches 0 and 1 are emitted under
      ' their own paths and branch 2 is dropped.
      If tree.PathCount > Params.Output.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
      End If

      For i As Integer = 0 To Params.Output.Count - 1
        If (i = tree.PathCount) Then Exit For
        Dim result As GH_Structure(Of IGH_Goo) = CType(Params.Output(i).VolatileData, GH_Structure(Of IGH_Goo))
        result.AppendRange(tree.Branches(i), tree.Path(i))
      Next i

    End Sub
#End Region

#Region " IGH_VarParamComponent Members "
    Public ReadOnly Property IsInputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsInputVariable
      Get
        Return False
      End Get
    End Property

    Public ReadOnly Property IsOutputVariable() As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsOutputVariable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Only output parameters count as variable, so the user may add or remove outputs but not
    ''' inputs.
    ''' </summary>
    Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements Grasshopper.Kernel.IGH_VarParamComponent.IsVariableParam
      If e.Side = GH_ParameterSide.Input Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Each new output is a generic parameter whose locked nickname is e.Index as text.
    ''' </summary>
    Public Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VarParamComponent.ConstructVariable
      Dim param As New Parameters.Param_GenericObject
      param.NickName = e.Index.ToString
      param.MutableNickName = False
      Return param
    End Function

    Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As GH_VariableParameterManager) Implements Grasshopper.Kernel.IGH_VarParamComponent.ManagerConstructed

    End Sub

    ''' <summary>
    ''' After any change on the output side, every output is renumbered from 0 so its name, nickname
    ''' and description follow its position. The description counts from one: output 11 becomes
    ''' "Branch 11" with nickname "11" and description "Branch number 12".
    ''' </summary>
    Public Sub ParametersModified(ByVal side As GH_VarParamSide) Implements Grasshopper.Kernel.IGH_VarParamComponent.ParametersModified
      If side = GH_VarParamSide.Output Then
        For i As Integer = 0 To Params.Output.Count - 1
          Dim param As Grasshopper.Kernel.IGH_Param = Params.Output(i)
          param.MutableNickName = False
          param.NickName = i.ToString
          param.Name = String.Format("Branch {0}", param.NickName)

          Select Case i
            Case 0
              Params.Output(i).Description = "First branch in tree"
            Case 1
              Params.Output(i).Description = "Second branch in tree"
            Case 2
              Params.Output(i).Description = "Third branch in tree"
            Case 3
              Params.Output(i).Description = "Fourth branch in tree"
            Case 4
              Params.Output(i).Description = "Fifth branch in tree"
            Case 5
              Params.Output(i).Description = "Sixth branch in tree"
            Case 6
              Params.Output(i).Description = "Seventh branch in tree"
            Case 7
              Params.Output(i).Description = "Eighth branch in tree"
            Case 8
              Params.Output(i).Description = "Ninth branch in tree"
            Case 9
              Params.Output(i).Description = "Tenth branch in tree"
            Case Else
              Params.Output(i).Description = String.Format("Branch number {0}", i + 1)
          End Select
        Next
      End If
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' The input is optional, and the two outputs are registered with empty names, which
  ''' VariableParameterMaintenance sets by position.
  ''' </summary>
  Public Class GH_ExplodeTreeComponent
    Inherits GH_Component
    Implements Grasshopper.Kernel.IGH_VariableParameterComponent

#Region " Constructor "
    Public Sub New()
      MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Sets", "Tree")
    End Sub
#End Region

#Region " Registration "
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to explode", GH_ParamAccess.tree)
      pManager(0).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
      pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{74CAD441-2264-45fe-A57D-85034751208A}")
      End Get
    End Property
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()
      ' Only the first iteration does any work, because each solve copies the entire input tree at
      ' once.
      If (DA.Iteration > 0) Then
        Exit Sub
      End If

      Dim tree As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      If tree Is Nothing Then Exit Sub
      If tree.IsEmpty Then Exit Sub

      If tree.PathCount > Params.Output.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
      End If

      ' Each output is cleared and relabelled on every solve. An output with a matching branch
      ' takes that branch's path as its nickname, and an output past the last branch shows "{ }"
      ' and stays empty. For example, paths {0;0} and {0;1} on three outputs give the nicknames
      ' {0;0}, {0;1} and { }.
      For i As Integer = 0 To Params.Output.Count - 1
        Dim result As GH_Structure(Of IGH_Goo) = CType(Params.Output(i).VolatileData, GH_Structure(Of IGH_Goo))
        result.Clear()

        If (i >= tree.PathCount) Then
          Params.Output(i).NickName = "{ }"
        Else
          Params.Output(i).NickName = tree.Path(i).ToString
          result.AppendRange(tree.Branches(i), tree.Path(i))
        End If
      Next i

    End Sub

#Region " GUI "

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' Adds the "Match outputs" menu entry; its handler resizes the outputs to the current branch
      ' count.
      GH_DocumentObject.Menu_AppendItem(menu, "Match outputs", AddressOf Menu_AutoCreateTree_Clicked)
    End Sub
    Private Sub Menu_AutoCreateTree_Clicked(ByVal sender As Object, ByVal e As EventArgs)

      ' The count comes from the input's current volatile data, so it reflects the last solution.
      ' If the counts already agree, nothing changes and no undo record is made.
      Dim pc As Integer = Params.Input(0).VolatileData.PathCount
      If Params.Output.Count = pc Then Return

      ' Recorded before any parameter changes so the undo restores the earlier output layout.
      RecordUndoEvent("Explode Match")


      ' New outputs come from CreateParameter and are appended at the end one at a time. Surplus
      ' outputs are always removed from the end, so lower-index outputs stay in place.
      If Params.Output.Count < pc Then

        While Params.Output.Count < pc
          Dim p As IGH_Param = CreateParameter(GH_ParameterSide.Output, Params.Output.Count)
          Params.RegisterOutputParam(p)
        End While

      ElseIf Params.Output.Count > pc Then

        While Params.Output.Count > pc
          Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
        End While

      End If

      ' The change is announced, VariableParameterMaintenance renames the outputs, and the expired
      ' solution reruns SolveInstance to fill and relabel them.
      Params.OnParametersChanged()
      VariableParameterMaintenance()
      ExpireSolution(True)
    End Sub

#End Region

#Region " IGH_VarParamComponent Members "
    ''' <summary>
    ''' Insertion and removal are allowed only on the output side, at any index.
    ''' </summary>
    Public Function CanInsertParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As Integer) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CanInsertParameter
      Return side = GH_ParameterSide.Output
    End Function

    Public Function CanRemoveParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As Integer) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CanRemoveParameter
      Return side = GH_ParameterSide.Output
    End Function

    Public Function CreateParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As Integer) As Grasshopper.Kernel.IGH_Param Implements Grasshopper.Kernel.IGH_VariableParameterComponent.CreateParameter
      Return New Grasshopper.Kernel.Parameters.Param_GenericObject
    End Function

    Public Function DestroyParameter(ByVal side As Grasshopper.Kernel.GH_ParameterSide, ByVal index As Integer) As Boolean Implements Grasshopper.Kernel.IGH_VariableParameterComponent.DestroyParameter
      Return True
    End Function

    ''' <summary>
    ''' Re-applies optional tree access to the input and names every output by position. The "-"
    ''' nickname remains until SolveInstance sets a branch path or "{ }" on the next solve.
    ''' </summary>
    Public Sub VariableParameterMaintenance() Implements Grasshopper.Kernel.IGH_VariableParameterComponent.VariableParameterMaintenance
      Params.Input(0).Optional = True
      Params.Input(0).Access = GH_ParamAccess.tree

      For i As Integer = 0 To Params.Output.Count - 1
        Params.Output(i).Name = String.Format("Branch {0}", i)
        Params.Output(i).NickName = "-"
        Params.Output(i).Description = String.Format("All data inside the branch at index: {0}", i)
        Params.Output(i).MutableNickName = False
        Params.Output(i).Access = GH_ParamAccess.tree
      Next

    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Lets the document upgrader replace the obsolete Explode Tree (UpgradeFrom) with
  ''' GH_ExplodeTreeComponent (UpgradeTo). The two GUIDs equal the ComponentGuid values of those
  ''' classes.
  ''' </summary>
  Public Class GH_UpgradeExplodeComponent
    Implements IGH_UpgradeObject

    Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        Return New Guid("{8A470A35-D673-4779-A65E-BA95765E59E4}")
      End Get
    End Property

    Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        Return New Guid("{74CAD441-2264-45fe-A57D-85034751208A}")
      End Get
    End Property

    Public ReadOnly Property Version As Date Implements IGH_UpgradeObject.Version
      Get
        Return New Date(2011, 12, 3, 23, 30, 0)
      End Get
    End Property

    ''' <summary>
    ''' A target that is not a component yields Nothing; otherwise GH_UpgradeUtil.SwapComponents
    ''' builds the replacement identified by UpgradeTo.
    ''' </summary>
    Public Function Upgrade(target As IGH_DocumentObject, document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade

      Dim comp As IGH_Component = TryCast(target, IGH_Component)
      If (comp Is Nothing) Then
        Return Nothing
      End If

      Return GH_UpgradeUtil.SwapComponents(comp, Me.UpgradeTo)

    End Function
  End Class

  Public Class GH_FlipDataMatrixComponent
    Inherits GH_Component

#Region " Constructor "

    Public Sub New()
      MyBase.New("Flip Matrix", "Flip", "Flip a matrix-like data tree by swapping rows and columns.", "Sets", "Tree")
      ' Hidden turns this component's preview off by default.
      Me.Hidden = True
    End Sub

#End Region

#Region " Registration "

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_MatrixFlip_24x24
      End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data matrix to flip", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Flipped data matrix", GH_ParamAccess.tree)
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{41AA4112-9C9B-42f4-847E-503B9D90E4C7}")
      End Get
    End Property

#End Region

#Region " Solution Methods "

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim tree As GH_Structure(Of IGH_Goo) = CType(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      ' An empty tree produces no output, and past this check tree.Path(0) is known to exist.
      If tree.IsEmpty Then Return

      'Verify that all paths have exactly the same length
      Dim pathlength As Integer = tree.Path(0).Length
      For i As Integer = 1 To tree.PathCount - 1
        If tree.Path(i).Length <> pathlength Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths in the input tree must have the same length")
          Exit Sub
        End If
      Next

      'Find the single changing index
      Dim locus As Integer = -1
      ' A single branch has no differing index, so its last index is used. For example, {0;0}
      ' holding [a,b] becomes {0;0} with [a] and {0;1} with [b].
      If tree.PathCount = 1 Then
        locus = pathlength - 1
      Else
        ' Each path is compared with the first. The first differing index fixes locus, and a
        ' difference at any other index aborts with an error.
        For b As Integer = 1 To tree.PathCount - 1
          For i As Integer = 0 To pathlength - 1
            If tree.Path(0)(i) <> tree.Path(b)(i) Then
              If locus < 0 OrElse locus = i Then
                locus = i
              Else
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths may only differ at a single locus")
                Exit Sub
              End If
            End If
          Next i
        Next
      End If

      'Execute transformation
      Dim result As New GH_Structure(Of IGH_Goo)
      ' Row jx collects item jx from every branch in branch order and is stored at the first path
      ' with index locus set to jx. Shorter branches add Nothing, so each row keeps one slot per
      ' input branch. The loop ends at the first row where no branch has an item. Example:
      ' {0;0}=[a,b,c] and {0;1}=[d,e] give {0;0}=[a,d], {0;1}=[b,e] and {0;2}=[c,Nothing].
      Dim jx As Integer = 0
      Do
        Dim lx As New List(Of IGH_Goo)
        Dim px As New GH_Path(tree.Path(0))
        px(locus) = jx
        Dim rowHasItem As Boolean = False
        For i As Integer = 0 To tree.PathCount - 1
          If jx < tree.Branches(i).Count Then
            lx.Add(tree.Branches(i)(jx))
            rowHasItem = True
          Else
            lx.Add(Nothing)
          End If
        Next
        If (Not rowHasItem) Then Exit Do
        result.AppendRange(lx, px)
        jx += 1
      Loop While jx <= Int32.MaxValue

      'Assign output data
      DA.SetDataTree(0, result)
    End Sub

#End Region

  End Class

  Public Class GH_ShiftDataPathComponent
    Inherits GH_Component

#Region " Constructor "

    Public Sub New()
      MyBase.New("Shift Paths", "PShift", "Shift the indices in all data tree paths", "Sets", "Tree")
    End Sub

#End Region

#Region " Query "
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ShiftDataPaths_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2D61F4E0-47C5-41d6-A41D-6AFA96EE63AF}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
#End Region

#Region " Registration "

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to modify", GH_ParamAccess.tree)
      ' The offset defaults to -1, which removes the last index of every path.
      pManager.AddIntegerParameter("Offset", "O", "Offset to apply to each branch", GH_ParamAccess.item, -1)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Shifted data", GH_ParamAccess.tree)
    End Sub

#End Region

#Region " Solve Instance "

    ''' <summary>
    ''' A negative offset drops that many indices from the end of each path, and a positive one
    ''' drops them from the start. For example, {0;1;2} becomes {0;1} with -1 and {1;2} with 1.
    ''' Branches that land on the same shifted path are appended together into one branch.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Nothing
      Dim offset As Integer = 0
      If Not DA.GetDataTree(0, tree) Then Exit Sub
      If Not DA.GetData(1, offset) Then Exit Sub

      Dim output As New GH_Structure(Of IGH_Goo)

      For bid As Integer = 0 To tree.PathCount - 1
        Dim p As GH_Path = tree.Path(bid)
        Dim branch As List(Of IGH_Goo) = tree.Branches(bid)

        If (offset <> 0) Then
          For i As Integer = 1 To Math.Abs(offset)
            If (offset < 0) Then
              p = p.CullElement()
            Else
              p = p.CullFirstElement()
            End If
          Next

          ' A branch whose path loses all its indices is reported under its original path and left
          ' out of the output, while the remaining branches are still processed.
          If p.Length = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Path {0} was shifted out of existence", tree.Path(bid)))
            Continue For
          End If
        End If

        output.AppendRange(branch, p)
      Next

      DA.SetDataTree(0, output)
    End Sub

#End Region

  End Class

  Public Class GH_NamedGroupComponent
    Inherits GH_Component

#Region " Constructor "

    Public Sub New()
      MyBase.New("Named Group", "Group", "Group a geometry set under a name", "Transform", "Util")
    End Sub

#End Region

#Region " Registration "
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{19E1C6E9-6823-4C37-A222-DB06EFBD998B}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.NamedGroupObjects_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGroupParameter("Group", "G", "Geometry group", GH_ParamAccess.item)
      pManager.AddGeometryParameter("Geometry", "G", "Geometry to group", GH_ParamAccess.list)
      pManager.AddTextParameter("Name", "N", "Group name", GH_ParamAccess.item)
      ' All three inputs are optional, so a group can be built from geometry and a name alone, or
      ' an incoming group can be passed through or edited.
      For i As Integer = 0 To 2
        pManager(i).Optional = True
      Next
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGroupParameter("Group", "G", "Geometry group", GH_ParamAccess.item)
      ' The geometry output's preview is hidden, but its objects are still output.
      pManager.HideParameter(pManager.AddGeometryParameter("Geometry", "G", "Group geometry", GH_ParamAccess.list))
      pManager.AddTextParameter("Name", "N", "Group name", GH_ParamAccess.item)
    End Sub
#End Region

#Region " Solve Instance "
    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim ggInput As New Types.GH_GeometryGroup
      Dim lggInput As New List(Of IGH_GeometricGoo)
      Dim nmInput As String = String.Empty
      DA.GetData(Of Types.GH_GeometryGroup)(0, ggInput)
      DA.GetDataList(Of IGH_GeometricGoo)(1, lggInput)
      DA.GetData(Of String)(2, nmInput)

      ' SourceCount tests whether an input is wired, not whether it holds data. When geometry or
      ' name is wired, a new group is built: wired geometry replaces the incoming group's objects
      ' and a wired name replaces its name, each falling back to the incoming group. For example,
      ' group "A" with three objects plus a wired name "B" gives a new group "B" with those three
      ' objects.
      If ((Params.Input(1).SourceCount <> 0) OrElse (Params.Input(2).SourceCount <> 0)) Then
        Dim ggInternal As New Types.GH_GeometryGroup
        If ((Params.Input(1).SourceCount <> 0) AndAlso (lggInput IsNot Nothing)) Then
          ggInternal.Objects.AddRange(lggInput)
        ElseIf (ggInput IsNot Nothing) Then
          ggInternal.Objects.AddRange(ggInput.Objects)
        End If
        If ((Params.Input(2).SourceCount <> 0) AndAlso (nmInput IsNot Nothing)) Then
          ggInternal.Name = nmInput
        ElseIf (ggInput IsNot Nothing) Then
          ggInternal.Name = ggInput.Name
        End If
        ggInput = ggInternal
      End If

      DA.SetData(0, ggInput)
      ' The ?. operator yields Nothing for the objects and the name when ggInput is Nothing,
      ' instead of raising an exception.
      DA.SetDataList(1, ggInput?.Objects)
      DA.SetData(2, ggInput?.Name)
    End Sub
#End Region

  End Class

  Public Class GH_GroupGeometryComponent
    Inherits GH_Component

#Region " Constructor "

    Public Sub New()
      MyBase.New("Group", "Group", "Group a geometry set", "Transform", "Util")
    End Sub

#End Region

#Region " Registration "
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{874EEBE7-835B-4f4f-9811-97E031C41597}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.GroupObjects_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGeometryParameter("Geometry", "G", "Geometry to group", GH_ParamAccess.list)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGroupParameter("Group", "G", "Grouped objects", GH_ParamAccess.item)
    End Sub
#End Region

#Region " Solve Instance "
    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim lgg As New List(Of IGH_GeometricGoo)
      ' A group is produced only when the list is read successfully, and the whole list goes into
      ' one new group per iteration.
      If DA.GetDataList(Of IGH_GeometricGoo)(0, lgg) Then
        Dim gg As New Types.GH_GeometryGroup
        gg.Objects.AddRange(lgg)
        DA.SetData(0, gg)
      End If
    End Sub
#End Region

  End Class

End Namespace
