' Provides two components that copy an incoming data tree to the output and strip nulls, and
' optionally items that report themselves invalid, from every branch. Both take the whole tree at
' once. On the first iteration they clear the output parameter's tree, merge the input into it and
' edit the copied branch lists in place, and later iterations return at once. The newer component
' adds an option to drop branches left with no items. The older one is hidden from the interface.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

#Region "#### DEPRECATED COMPONENTS"

    ''' <summary>
    ''' Older variant without the empty-branch option. ExposeInUI returns False, so it is not shown
    ''' in the interface.
    ''' </summary>
    Public Class EH_CleanStructureComponent_OBSOLETE
        Inherits EH_Component

        Public Sub New()
            MyBase.New("Clean Tree", _
                       "Clean", _
                       "Removes all null and invalid entries from a Data tree.", _
                       "Logic", _
                       "Tree")
        End Sub

        Public Overrides ReadOnly Property ExposeInUI As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data stream to clean", False)
            pManager.Register_BooleanParam("Clean Invalid", "X", "Remove invalid entries.", True, False)

            ' Tree access hands the component the entire input tree in one call, which is why
            ' SolveInstance works only on iteration zero.
            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_OutputParamManager)
            pManager.Register_GenericParam("Data", "D", "Spotless data")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            ' All work happens on the first iteration; any later ones return without touching the
            ' output.
            If DA.Iteration > 0 Then Return

            ' More than one boolean raises an error message but does not stop the solve. Only the
            ' value read on iteration zero takes effect.
            If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "This component only accepts a single input boolean.")
            Dim clean_invalids As Boolean = False
            ' If the boolean cannot be read, the method returns before the output tree is cleared.
            If (Not DA.GetData(Of Boolean)(1, clean_invalids)) Then Return

            DA.DisableGapLogic()

            ' The output tree is cleared and refilled from the input through MergeStructure, which
            ' builds new branch lists holding the same item references. Removing entries below
            ' therefore leaves the input tree's lists intact.
            Dim tree As EH_Structure(Of IEH_Goo) = DirectCast((Params.Input(0).VolatileData), EH_Structure(Of IEH_Goo))
            Dim clone As EH_Structure(Of IEH_Goo) = DirectCast((Params.Output(0).VolatileData), EH_Structure(Of IEH_Goo))
            clone.Clear()
            clone.MergeStructure(tree)

            For Each lst As List(Of IEH_Goo) In clone.Branches
                ' Walking each branch backwards keeps the indices of unvisited items valid after
                ' RemoveAt. Nulls are removed whatever X is, and they are tested first so IsValid
                ' is never called on a null. Example: [a, null, b] with X false becomes [a, b].
                For i As Integer = lst.Count - 1 To 0 Step -1
                    If lst.Item(i) Is Nothing Then
                        lst.RemoveAt(i)
                    ElseIf clean_invalids AndAlso (Not lst.Item(i).IsValid) Then
                        lst.RemoveAt(i)
                    End If
                Next
            Next

        End Sub

        Public Overrides ReadOnly Property Icon_24x24 As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_ClearStructure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{70CE4230-DA08-4fce-B29D-63DC42A88585}")
            End Get
        End Property
    End Class

#End Region

    Public Class EH_CleanStructureComponent
        Inherits EH_Component

        Public Sub New()
            MyBase.New("Clean Tree", _
                       "Clean", _
                       "Removed all null and invalid entries from a Data tree.", _
                       "Logic", _
                       "Tree")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data tree to clean", False)
            pManager.Register_BooleanParam("Clean Invalid", "X", "Remove invalid entries.", True, False)
            pManager.Register_BooleanParam("Clean Empty", "E", "Remove empty branches.", False, False)

            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_OutputParamManager)
            pManager.Register_GenericParam("Data", "D", "Spotless data")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            If DA.Iteration > 0 Then Return

            If Params.Input(1).VolatileDataCount > 1 Then AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "This component only accepts a single value for [X].")
            If Params.Input(2).VolatileDataCount > 1 Then AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "This component only accepts a single value for [E].")
            Dim clean_invalid As Boolean = False
            Dim clean_empty As Boolean = False
            If (Not DA.GetData(Of Boolean)(1, clean_invalid)) Then Return
            ' If either boolean cannot be read, the method returns before the output tree is
            ' cleared.
            If (Not DA.GetData(Of Boolean)(2, clean_empty)) Then Return

            DA.DisableGapLogic()

            Dim tree As EH_Structure(Of IEH_Goo) = DirectCast((Params.Input(0).VolatileData), EH_Structure(Of IEH_Goo))
            Dim clone As EH_Structure(Of IEH_Goo) = DirectCast((Params.Output(0).VolatileData), EH_Structure(Of IEH_Goo))
            clone.Clear()
            clone.MergeStructure(tree)

            'Cleanup nulls and invalids.
            For Each lst As List(Of IEH_Goo) In clone.Branches
                ' Removal happens inside each branch only, so paths keep their values and only
                ' item indices shift.
                For i As Integer = lst.Count - 1 To 0 Step -1
                    If lst.Item(i) Is Nothing Then
                        lst.RemoveAt(i)
                    ElseIf clean_invalid AndAlso (Not lst.Item(i).IsValid) Then
                        lst.RemoveAt(i)
                    End If
                Next
            Next

            If (clean_empty) Then
                'Cleanup all the empty lists
                For i As Integer = clone.PathCount - 1 To 0 Step -1
                    If (clone.Branches(i).Count = 0) Then clone.RemovePath(clone.Path(i))
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property Icon_24x24 As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_ClearStructure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As System.Guid
            Get
                Return New Guid("{7991BC5F-8A01-4768-BFB0-A39357AC6B84}")
            End Get
        End Property

        Protected Overrides ReadOnly Property HelpDescription As String
            Get
                ' Builds the help text from paragraphs separated by both an HTML break tag and a
                ' line feed.
                Dim desc As String = ""
                desc &= "Removes all null and invalid entries from a Data tree. Whenever an operation fails, it is possible that a null or invalid Data item will be stored in a Data tree. " & _
                        "These nulls and invalids tend to spawn further nulls down stream because they trigger computations on invalid inputs. <BR><BR>"
                desc &= ASSERT_Util.lf
                desc &= "With this component you can remove all the null and invalid items from a tree and even remove those branches that no longer carry any data items. <BR><BR>"
                desc &= ASSERT_Util.lf
                desc &= "This component will not alter the paths of existing branches, but the indices Data items might change if they are preceded by nulls or invalids."
                Return desc
            End Get
        End Property
    End Class
End Namespace
