' Produces a copy of the input tree in which the leading path indices shared by every branch are
' stripped off. The paths are copied into integer lists. The first index is then removed from all
' of them for as long as every path has more than one index and all paths agree on that first
' index. Each branch is finally appended under its shortened path, in the original order. An empty
' input gives an empty output, a single-branch input is flattened into {0}, and all work happens
' in the first iteration on the parameters' volatile data.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Components

    Public Class EH_SimplifyTreeComponent
        Inherits EH_Component

#Region " Constructors "

        Public Sub New()
            MyBase.New("Simplify Tree", _
                       "Simplify", _
                       "Simplify a tree by removing the overlap shared amongst all branches.", _
                       "Logic", _
                       "Tree")
        End Sub

#End Region


#Region " Registration "

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
            pManager.Register_GenericParam("Tree", "T", "Tree to simplify.", False)
            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_GenericParam("Tree", "T", "Simplified tree.")
        End Sub

#End Region


#Region " Methods "

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

            DA.DisableGapLogic()
            ' The first iteration handles the whole tree, so later iterations return without
            ' rebuilding it.
            If (DA.Iteration > 0) Then Return

            Dim old_structure As EH_Structure(Of IEH_Goo) = Me.Params.Input(0).VolatileData
            Dim new_structure As EH_Structure(Of IEH_Goo) = Me.Params.Output(0).VolatileData
            ' The output is cleared before the empty check, so an empty input leaves an empty
            ' output rather than a stale one.
            new_structure.Clear()

            ' If the structure is empty, there's nothing to do.
            If (old_structure.IsEmpty) Then
                Return
            ElseIf (old_structure.PathCount = 1) Then
                ' A lone branch has no other path to share a prefix with, so it is copied and
                ' flattened to {0}.
                new_structure.MergeStructure(old_structure)
                new_structure.Flatten(New EH_Path(0))
                Return
            End If

            ' Get a list of all structure paths, and work with these as regular integer lists
            Dim modifiable_paths As New List(Of List(Of Integer))
            For i As Integer = 0 To old_structure.PathCount - 1
                Dim modifiable_path As New List(Of Integer)
                ' The index values are copied into a new list, so removing indices later never
                ' changes the input tree's own paths.
                modifiable_path.AddRange(old_structure.Path(i).InternalPath)
                modifiable_paths.Add(modifiable_path)
            Next

            ' Each pass compares the first index of every path. It stops as soon as any path is
            ' down to one index or two paths disagree; otherwise every path loses its first index.
            ' For example, {0;1;0}, {0;1;1} and {0;2;0} agree on 0 and become {1;0}, {1;1} and
            ' {2;0}, and the next pass sees 1 and 2 and stops. A single-index path anywhere stops
            ' stripping altogether.
            Do
                ' The value -1 marks that no first index has been recorded yet in this pass.
                Dim shared_index As Integer = -1
                For Each path As List(Of Integer) In modifiable_paths

                    ' if the path only has one index, there's no point in shifting it
                    If (path.Count = 1) Then Exit Do
                    ' if the first time, store the index of the first item in the path
                    If (shared_index < 0) Then
                        shared_index = path(0)
                        ' if following times the indices differ, then we can stop
                    ElseIf (shared_index <> path(0)) Then
                        Exit Do
                    End If

                Next

                ' shift all paths
                For Each path As List(Of Integer) In modifiable_paths
                    ' Every path loses the same shared leading index, so paths that were distinct
                    ' before the removal stay distinct after it.
                    path.RemoveAt(0)
                Next
            Loop

            ' modifiable_paths was filled in the same order as the input paths, so index i still
            ' pairs each shortened path with its original branch.
            For i As Integer = 0 To modifiable_paths.Count - 1
                Dim path As New EH_Path(modifiable_paths(i).ToArray)
                ' The branch is cast to IEnumerable(Of IEH_Goo), the form AppendRange takes here.
                new_structure.AppendRange(CType(old_structure.Branches(i), IEnumerable(Of IEH_Goo)), path)
            Next

        End Sub

#End Region


#Region " Properties "

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{06B3086C-1E9D-41c2-BCFC-BB843156196E}")
            End Get
        End Property

        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_SimplifyTree
            End Get
        End Property

        ''' <summary>
        ''' The help example matches the loop: the six paths share only the leading 0, so exactly
        ''' one index is stripped. They differ at the second index, so stripping stops there.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Dim sHelp As String = ""

                sHelp &= "Simplify a tree by removing the overlap shared amongst all branches. " & _
                         "Imagine a tree with six branches: <BR><BR>" & _
                         ASSERT_Util.lf & _
                         "A = {0;1;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "B = {0;1;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "C = {0;1;2}<BR>" & _
                         ASSERT_Util.lf & _
                         "D = {0;2;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "E = {0;2;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "F = {0;3;0}<BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "As you can see all these branches share the same first index (0). " & _
                         "Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" & _
                         ASSERT_Util.lf & _
                         "A = {1;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "B = {1;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "C = {1;2}<BR>" & _
                         ASSERT_Util.lf & _
                         "D = {2;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "E = {2;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "F = {3;0}<BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "Overlap is only valid if it is continuous from the first index in the path. " & _
                         "For example, if all the branches also happened to have the same final index, " & _
                         "it would not count as an overlap since they differ before that final index."

                Return sHelp
            End Get
        End Property

#End Region


    End Class

End Namespace
