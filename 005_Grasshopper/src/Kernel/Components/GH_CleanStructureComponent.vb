' Two Clean Tree components copy the input tree into the output and prune it in place. Every null
' item is removed, and invalid items are removed too when X is true. The current component can
' also drop branches left empty when E is true. The obsolete variant differs only in lacking E,
' keeps its own ComponentGuid and stays hidden. Both do all their work in the first iteration and
' write straight into the output parameter's volatile data rather than through DA.SetData.
Imports System.Drawing.Bitmap
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  '''<summary>
  '''  Old component. Used structure class, which has now been marked obsolete.
  '''  This component only is here to ensure definition pre-upgrade does not break.
  '''</summary>
  Public Class GH_CleanStructureComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Clean Tree", "Clean", "Removes all null and invalid entries from a Data tree.", "Sets", "Tree")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data stream to clean", GH_ParamAccess.item)
      pManager.AddBooleanParameter("Clean Invalid", "X", "Remove invalid entries.", GH_ParamAccess.item, True)
      ' The parameter is registered with item access and then switched to tree access, so it ends
      ' up matching the tree input of the current component.
      pManager(0).Access = GH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Spotless data", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' With D at tree access the whole tree is handled in iteration 0, so any later iterations,
      ' such as those caused by several X values, do nothing.
      If DA.Iteration > 0 Then Return

      ' Several X values raise an error message, but solving continues with the value fetched for
      ' this iteration.
      If Params.Input(1).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single input boolean.")
      End If

      Dim bCleanup As Boolean = False
      ' If no X value can be read, this method writes nothing to the output.
      If DA.GetData(1, bCleanup) = False Then Return

      DA.DisableGapLogic()
      ' The pruning below relies on both volatile data sets being GH_Structure(Of IGH_Goo), since
      ' the casts give Nothing for any other type.
      Dim src As GH_Structure(Of IGH_Goo) = TryCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim tgt As GH_Structure(Of IGH_Goo) = TryCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' Clearing first keeps items left from a previous solution from piling up alongside the
      ' merged copy of the source.
      tgt.Clear()
      tgt.MergeStructure(src)

      For Each branch As List(Of IGH_Goo) In tgt.Branches
        ' Walking backwards keeps RemoveAt from shifting items not yet visited. In [a, null,
        ' null], i=2 and i=1 are removed and a stays at index 0, whereas a forward walk would skip
        ' the second null.
        For i As Integer = branch.Count - 1 To 0 Step -1
          If branch(i) Is Nothing Then
            branch.RemoveAt(i)
          ElseIf (bCleanup) AndAlso (Not branch(i).IsValid) Then
            branch.RemoveAt(i)
          End If
        Next
      Next

    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{70CE4230-DA08-4fce-B29D-63DC42A88585}")
      End Get
    End Property

  End Class

  Public Class GH_CleanStructureComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Clean Tree", "Clean", "Removed all null and invalid entries from a Data tree.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data tree to clean", GH_ParamAccess.tree)
      pManager.AddBooleanParameter("Clean Invalid", "X", "Remove invalid entries.", GH_ParamAccess.item, True)
      ' E defaults to False, so empty branches are kept unless removal is asked for.
      pManager.AddBooleanParameter("Clean Empty", "E", "Remove empty branches.", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Spotless data", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      If DA.Iteration > 0 Then Return

      If Params.Input(1).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [X].")
      End If
      If Params.Input(2).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [E].")
      End If

      Dim bCleanup As Boolean = False
      Dim bRemoveEmpty As Boolean = False

      If DA.GetData(1, bCleanup) = False Then Return
      If DA.GetData(2, bRemoveEmpty) = False Then Return

      DA.DisableGapLogic()
      Dim src As GH_Structure(Of IGH_Goo) = TryCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim tgt As GH_Structure(Of IGH_Goo) = TryCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      tgt.Clear()
      tgt.MergeStructure(src)

      For Each branch As List(Of IGH_Goo) In tgt.Branches
        For i As Integer = branch.Count - 1 To 0 Step -1
          If branch(i) Is Nothing Then
            branch.RemoveAt(i)
          ElseIf (bCleanup) AndAlso (Not branch(i).IsValid) Then
            branch.RemoveAt(i)
          End If
        Next
      Next

      If bRemoveEmpty Then
        ' Paths are visited from last to first because RemovePath shrinks the path list, and
        ' Branches(p) and Path(p) are read at the same index as a matching pair. With three paths
        ' where branch 1 was emptied, p=2 is kept, p=1 is removed, and p=0 is still checked at its
        ' unchanged index.
        For p As Integer = tgt.PathCount - 1 To 0 Step -1
          If tgt.Branches(p).Count = 0 Then
            tgt.RemovePath(tgt.Path(p))
          End If
        Next
      End If

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Primary exposure makes this version visible, unlike the obsolete one, which is hidden.
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClearStructure_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' This Guid differs from the obsolete component's, so each version keeps its own identity.
        Return New Guid("{7991BC5F-8A01-4768-BFB0-A39357AC6B84}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Removes all null and invalid entries from a Data tree. " & _
               "Whenever an operation fails, it is possible that a null " & _
               "or invalid Data item will be stored in a Data tree. These nulls " & _
               "and invalids tend to spawn further nulls down stream because they " & _
               "trigger computations on invalid inputs. <BR><BR>" & System.Environment.NewLine & _
               "With this component you can remove all the null and invalid items from a " & _
               "tree and even remove those branches that no longer carry any data items. <BR><BR>" & System.Environment.NewLine & _
               "This component will not alter the paths of existing branches, but the " & _
               "indices Data items might change if they are preceded by nulls or invalids."
      End Get
    End Property
  End Class

End Namespace
