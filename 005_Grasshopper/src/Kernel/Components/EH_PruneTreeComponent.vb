' Copies the input tree to the output and then removes every branch whose item count lies within
' the inclusive range given by the Minimum and Maximum inputs. Both limits are read once per
' solution. An error is reported when either limit input holds more than one value, and a negative
' maximum means there is no upper limit. All work happens in the first iteration on the
' parameters' volatile data, and branches are removed by walking the path list from the end.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    Public Class EH_PruneTreeComponent
        Inherits EH_Component

#Region " Constructors "

        Public Sub New()
            MyBase.New("Prune Tree", _
                       "Prune", _
                       "Removed small branches from a Data tree.", _
                       "Logic", _
                       "Tree")
        End Sub

#End Region

#Region " Registration "

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data tree to prune", False)
            ' Both limits default to 0, so with nothing connected only branches with zero items
            ' are removed.
            pManager.Register_IntegerParam("Minimum", "N0", "Remove branches with more than or N0 items.", 0, False)
            pManager.Register_IntegerParam("Maximum", "N1", "Remove branches with fewer than or N1 items.", 0, False)
            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_GenericParam("Tree", "T", "Pruned tree")
        End Sub

#End Region

#Region " Methods "

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

            ' The first iteration handles the whole tree, so later iterations return early.
            If (DA.Iteration > 0) Then Return

            ' These checks only add a message. The solve still goes on with whatever single value
            ' GetData returns below.
            If (Me.Params.Input(1).VolatileDataCount > 1) Then Me.AddRuntimeMessage(Kernel.EH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N0].")
            If (Me.Params.Input(2).VolatileDataCount > 1) Then Me.AddRuntimeMessage(Kernel.EH_RuntimeMessageLevel.Error, "This component only accepts a single value for [N1].")

            Dim min As Integer
            If Not DA.GetData(Of Integer)(1, min) Then Exit Sub
            Dim max As Integer
            If Not DA.GetData(Of Integer)(2, max) Then Exit Sub

            ' A negative maximum removes the upper bound. With min=6 and max=-1, max becomes
            ' Integer.MaxValue, and every branch with 6 or more items is pruned.
            If (max < 0) Then max = Integer.MaxValue

            DA.DisableGapLogic()

            Dim input_tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
            Dim output_tree As EH_Structure(Of IEH_Goo) = Params.Output(0).VolatileData

            output_tree.Clear()
            ' The output starts as a full copy of the input, and the loop below deletes paths from
            ' that copy.
            output_tree.MergeStructure(input_tree)

            ' Walking from the last index down means removing path i cannot disturb the lower
            ' indices that are still to be visited.
            For i As Integer = output_tree.PathCount - 1 To 0 Step -1

                Dim count As Integer = output_tree.Branches(i).Count

                ' Branches outside [min, max] are kept. For example, min=5 and max=9 keep a 4-item
                ' and a 10-item branch but remove a 7-item one. If min is greater than max, no
                ' branch can fall in the range and nothing is removed.
                If (count < min) OrElse (count > max) Then Continue For

                output_tree.RemovePath(output_tree.Path(i))


            Next

        End Sub

#End Region


#Region " Properties "

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{FE769F85-8900-45dd-BA11-EC9CD6C778C6}")
            End Get
        End Property

        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_PruneTree
            End Get
        End Property
        
        ''' <summary>
        ''' The help text describes the same inclusive [lower, upper] test as SolveInstance,
        ''' including the negative-upper case, with worked limits.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Dim sHelp As String = ""

                sHelp &= "Removes all branches from a Tree that carry a special number of Data items. " & _
                     "You can supply both a lower and an upper limit for branch pruning. " & _
                     "<BR><BR>" & _
                     ASSERT_Util.lf

                sHelp &= "By default, both limits are set to zero, which indicates " & _
                         "that only empty branches will be pruned. If you raise the " & _
                         "upper limit to 3, then all branches which contain 3 items or less " & _
                         "will be pruned. <BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "Similary, if (lower=5 & upper=9) then all branches that " & _
                         "contain between (and including) 5 and 9 items will be removed. " & _
                         "<BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "If the upper limit is set to a negative value, it will not " & _
                         "be taken into account. Hence, a limit setting of (lower=6 & upper=-1) " & _
                         "will remove all branches which contain more than 5 items."

                Return sHelp
            End Get
        End Property

#End Region

    End Class

End Namespace
