' Removes the run of leading indices that every path shares. Each input path's indices are copied
' into an integer list, and the first index is removed from all lists for as long as they all
' agree on it and none is down to one index. Each input branch is then appended to the output
' under its shortened path. A single-path tree is flattened to {0}, and empty input leaves the
' output cleared. SolveInstance works only on the first iteration.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Old simplify tree component that removed all overlap.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Simplify Tree", "Simplify", "Simplify a tree by removing the overlap shared amongst all branches.", "Sets", "Tree")
    End Sub

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Tree to simplify.", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Simplified tree.", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()
      If DA.Iteration > 0 Then
        Return
      End If

      Dim Tin As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim Tout As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      ' The output is cleared before the empty check, so empty input produces an empty output and
      ' nothing from an earlier solve.
      Tout.Clear()
      If Tin.IsEmpty Then Return

      If Tin.PathCount = 1 Then
        ' Special case: trees with a single path
        Tout.MergeStructure(Tin)
        ' With no other path to compare against, any single path, such as {3;4}, becomes {0}.
        Tout.Flatten(New GH_Path(0))
        Return
      End If

      ' ilist(i) holds the indices of Tin.Path(i). The final loop relies on this pairing by
      ' position to attach each branch to its new path.
      Dim ilist As New List(Of List(Of Int32))
      For i As Integer = 0 To Tin.PathCount - 1
        Dim x As New List(Of Int32)
        x.AddRange(Tin.Path(i).Indices)
        ilist.Add(x)
      Next

      ' This loop ends only through GoTo stoploop. Each full pass removes one leading index from
      ' every list.
      While (True)
        Dim lead As Integer = -1

        For Each x As List(Of Integer) In ilist
          ' Stopping when any list has a single index left means no path is ever shortened to
          ' nothing.
          If x.Count = 1 Then GoTo stoploop

          ' A lead of -1 means no first index has been recorded yet in this pass. For {0;1;0} and
          ' {0;2;1}, the first pass agrees on 0 and trims both paths to {1;0} and {2;1}. The
          ' second pass finds 1 and 2, which differ, so the loop stops.
          If lead < 0 Then
            lead = x(0)
          Else
            If lead <> x(0) Then GoTo stoploop
          End If
        Next

        ' This is reached only when every list shares the same first index and has more than one
        ' index.
        For Each x As List(Of Integer) In ilist
          x.RemoveAt(0)
        Next
      End While
stoploop:
      For i As Integer = 0 To ilist.Count - 1
        ' Removing the same prefix from distinct paths leaves them distinct, so no two branches
        ' merge here.
        Dim p As New GH_Path(ilist.Item(i).ToArray)
        Tout.AppendRange(Tin.Branch(i), p)
      Next
    End Sub

    ''' <summary>
    ''' Exposure in Grasshopper interface
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{06B3086C-1E9D-41c2-BCFC-BB843156196E}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the detailed description of this component.
    ''' </summary>
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Simplify a tree by removing the overlap shared amongst all branches. " & _
               "Imagine a tree with six branches: <BR><BR>" & Environment.NewLine & "A = {0;1;0}<BR>" & Environment.NewLine & "B = {0;1;1}" & _
               "<BR>" & Environment.NewLine & "C = {0;1;2}<BR>" & Environment.NewLine & "D = {0;2;0}<BR>" & Environment.NewLine & "E = {0;2;1}<BR>" & Environment.NewLine & _
               "F = {0;3;0}<BR><BR>" & Environment.NewLine & "As you can see all these branches share the same first index (0). " & _
               "Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" & Environment.NewLine & "A = {1;0}<BR>" & Environment.NewLine & _
               "B = {1;1}<BR>" & Environment.NewLine & "C = {1;2}<BR>" & Environment.NewLine & "D = {2;0}<BR>" & Environment.NewLine & "E = {2;1}<BR>" & Environment.NewLine & "F = {3;0}<BR><BR>" & Environment.NewLine & _
               "Overlap is only valid if it is continuous from the first index in the path. For example, " & _
               "if all the branches also happened to have the same final index, it would not count as an overlap " & _
               "since they differ before that final index."
      End Get
    End Property

  End Class
End Namespace
