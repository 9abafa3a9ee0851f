' Splits a data tree so that each branch appears on its own output parameter. Two components do
' this. Both read the input tree straight from VolatileData on the first iteration and put branch
' i on output i under its original path. The hidden older class resizes its outputs through
' IGH_VarParamComponent and labels them with fixed ordinal descriptions. The newer class uses
' IGH_VariableParameterComponent and labels each output with the path it carries. It also offers a
' menu item that grows or shrinks the outputs to the input's branch count.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
    ''' <summary>
    ''' Only the output side is variable through IGH_VarParamComponent, and each added output is a
    ''' generic parameter labelled by its index.
    ''' </summary>
    Public Class GH_ExplodeTreeComponent_OBSOLETE
        Inherits GH_Component
        Implements IGH_VarParamComponent

        Public Sub New()
            MyBase.New("Explode Tree", "BANG!", "Extract all the branches from a tree", "Sets", "Tree")
        End Sub
        Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("Tree", "T", "Data tree to explode", GH_ParamAccess.tree)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
            pManager.AddGenericParameter("Branch 0", "0", "First branch in tree", GH_ParamAccess.tree)
            pManager.AddGenericParameter("Branch 1", "1", "Second branch in tree", GH_ParamAccess.tree)

            ' The nicknames are locked because ParametersModified rewrites them from the output
            ' index.
            pManager(0).MutableNickName = False
            pManager(1).MutableNickName = False
        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{8A470A35-D673-4779-A65E-BA95765E59E4}")
            End Get
        End Property

        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            DA.DisableGapLogic()

            ' The whole tree is read through VolatileData on the first iteration, so each later
            ' iteration returns at once instead of appending the branches again.
            If DA.Iteration > 0 Then
                Return
            End If

            ' DirectCast expects the input data to be a GH_Structure(Of IGH_Goo); a missing or
            ' empty tree adds nothing to the outputs.
            Dim tree = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
            If tree Is Nothing OrElse tree.IsEmpty Then
                Return
            End If

            ' Branches past the last output are dropped, and this warning is their only trace;
            ' with 5 paths and 2 outputs, branches 2 to 4 are lost.
            If tree.PathCount > Params.Output.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
            End If

            ' The loop ends at the smaller of output count and path count; with 2 paths and 4
            ' outputs it exits at i = 2, and outputs 2 and 3 get no new data.
            For i As Integer = 0 To Params.Output.Count - 1
                If i = tree.PathCount Then
                    Exit For
                End If

                Dim target = DirectCast(Params.Output(i).VolatileData, GH_Structure(Of IGH_Goo))
                ' Branch i goes to output i under its source path, so downstream components still
                ' see the original path.
                target.AppendRange(tree.Branches(i), tree.Path(i))
            Next
        End Sub

#Region "Variable Parameter"

        Public ReadOnly Property IsInputVariable As Boolean Implements IGH_VarParamComponent.IsInputVariable
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsOutputVariable As Boolean Implements IGH_VarParamComponent.IsOutputVariable
            Get
                Return True
            End Get
        End Property
        Public Function IsVariableParam(e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
            ' Only outputs count as variable; the single Tree input stays fixed.
            Return If(e.Side = GH_VarParamSide.Input, False, True)
        End Function
        Public Function ConstructVariable(e As GH_VarParamEventArgs) As IGH_Param Implements IGH_VarParamComponent.ConstructVariable
            ' e.Index becomes the first nickname, so a new output at index 3 shows 3 until
            ' ParametersModified relabels every output.
            Return New Parameters.Param_GenericObject() With {.NickName = e.Index.ToString(), .MutableNickName = False}
        End Function
        Public Sub ManagerConstructed(side As GH_VarParamSide, manager As GH_VariableParameterManager) Implements IGH_VarParamComponent.ManagerConstructed
        End Sub
        ''' <summary>
        ''' After any output change, every output is renumbered from 0 so that it matches the branch
        ''' index it receives in SolveInstance; removing output 1 of three turns the former output 2
        ''' into Branch 1.
        ''' </summary>
        Public Sub ParametersModified(side As GH_VarParamSide) Implements IGH_VarParamComponent.ParametersModified
            If side = GH_VarParamSide.Output Then
                For i As Integer = 0 To Params.Output.Count - 1
                    Dim p As IGH_Param = Params.Output(i)
                    p.MutableNickName = False
                    p.NickName = i.ToString()
                    p.Name = String.Format("Branch {0}", p.NickName)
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
                        ' Ordinals are spelled out for indices 0 to 9 only; index 10 lands here as
                        ' Branch number 11, counting from one while the name counts from zero.
                        Case Else
                            Params.Output(i).Description = String.Format("Branch number {0}", i + 1)
                    End Select
                Next
            End If
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' The user can add and remove outputs on the output side, and the Match outputs menu item sets
    ''' their count to the input's branch count.
    ''' </summary>
    Public Class GH_ExplodeTreeComponent
        Inherits GH_Component
        Implements IGH_VariableParameterComponent

        Public Sub New()
            MyBase.New("炸开树", "炸开树", "从树上提取所有分支", "集合", "树")
        End Sub
        Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
            pManager.AddGenericParameter("要炸开的树", "D", "要炸开的树", GH_ParamAccess.tree)
            ' With the input optional, the component can sit unconnected; an empty tree then makes
            ' SolveInstance return early.
            pManager(0).Optional = True
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
            ' The outputs start blank; VariableParameterMaintenance gives them names, descriptions
            ' and tree access.
            pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
            pManager.AddGenericParameter("", "", "", GH_ParamAccess.tree)
        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ExplodeTree_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{74CAD441-2264-45fe-A57D-85034751208A}")
            End Get
        End Property

        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            DA.DisableGapLogic()

            If DA.Iteration > 0 Then
                Return
            End If

            Dim tree = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
            If tree Is Nothing OrElse tree.IsEmpty Then
                Return
            End If

            If tree.PathCount > Params.Output.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Tree contains more branches than this component has output parameters.")
            End If

            ' Every output is cleared first, so outputs beyond the path count end up empty instead
            ' of holding data from an earlier solve.
            For i As Integer = 0 To Params.Output.Count - 1
                Dim target = DirectCast(Params.Output(i).VolatileData, GH_Structure(Of IGH_Goo))
                target.Clear()

                If i >= tree.PathCount Then
                    ' The nickname shows the path each output carries, or { } when it carries
                    ' none; paths {0;0},{0;1} on three outputs label them {0;0}, {0;1} and { }.
                    Params.Output(i).NickName = "{ }"
                Else
                    Params.Output(i).NickName = tree.Path(i).ToString
                    target.AppendRange(tree.Branches(i), tree.Path(i))
                End If
            Next
        End Sub

        Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As ToolStripDropDown)
            Menu_AppendItem(menu, "Match outputs", AddressOf Menu_AutoCreateTree_Clicked)
        End Sub

        Private Sub Menu_AutoCreateTree_Clicked(sender As Object, e As EventArgs)
            ' The count comes from the input's last solved data; with no data it is 0 and every
            ' output is removed.
            Dim branchCount As Integer = Params.Input(0).VolatileData.PathCount

            If Params.Output.Count = branchCount Then Return
            ' The undo record is taken before any output changes, so one undo restores the former
            ' layout.
            RecordUndoEvent("Explode Match")

            If Params.Output.Count < branchCount Then
                While Params.Output.Count < branchCount
                    ' New outputs are appended at the end through this component's own
                    ' CreateParameter, so existing outputs keep their indices.
                    Dim param As IGH_Param = Me.CreateParameter(GH_ParameterSide.Output, Params.Output.Count)
                    Params.RegisterOutputParam(param)
                End While
            ElseIf Params.Output.Count > branchCount Then
                While Params.Output.Count > branchCount
                    ' Outputs are removed from the end, so the lowest indices, which carry the
                    ' first branches, remain.
                    Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
                End While
            End If

            ' The order matters: the layout is refreshed, maintenance relabels every output with
            ' the - placeholder, then ExpireSolution(True) re-solves so SolveInstance replaces
            ' those nicknames with branch paths.
            Params.OnParametersChanged()
            VariableParameterMaintenance()
            ExpireSolution(True)
        End Sub

        Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
            ' Any output position can be inserted or removed by the user; the single input cannot.
            Return If(side = GH_ParameterSide.Output, True, False)
        End Function

        Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
            Return If(side = GH_ParameterSide.Output, True, False)
        End Function

        Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
            Return New Parameters.Param_GenericObject()
        End Function

        Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
            ' Removal is never refused.
            Return True
        End Function

        ''' <summary>
        ''' Resets the input to an optional tree and each output to a tree-access parameter named by
        ''' its index; the next solve overwrites the - nickname with a path.
        ''' </summary>
        Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
            Params.Input(0).Optional = True
            Params.Input(0).Access = (GH_ParamAccess.tree)

            For i As Integer = 0 To Params.Output.Count - 1
                Params.Output(i).Name = String.Format("Branch {0}", i)
                Params.Output(i).NickName = "-"
                Params.Output(i).Description = String.Format("All data inside the branch at index: {0}", i)
                Params.Output(i).MutableNickName = False
                Params.Output(i).Access = GH_ParamAccess.tree
            Next
        End Sub
    End Class
End Namespace
