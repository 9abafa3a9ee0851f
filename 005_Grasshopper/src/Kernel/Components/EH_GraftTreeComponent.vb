Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    ''' <summary>
    ''' Gives every data item its own branch by adding one index to its path. That index is the
    ''' item's position in its branch.
    ''' </summary>
    Public Class EH_GraftTreeComponent
        Inherits EH_Component

#Region " Constructors "

        Public Sub New()
            MyBase.New("Graft Tree", _
                       "Graft", _
                       "Graft a tree by adding an extra branch for every data item.", _
                       "Logic", _
                       "Tree")
        End Sub

#End Region


#Region " Registration "

        ''' <summary>
        ''' Input 0 is set to tree access below, so the component receives the whole data tree at
        ''' once, which is why SolveInstance does all its work in a single iteration.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data to sprout", False)
            ' Strip defaults to False, so null items also get branches unless it is set.
            pManager.Register_BooleanParam("Strip", "S", "Do not create branches for null items", False, False)
            ' Without tree access the data would arrive item by item, and ExtrudePath could not
            ' see the branch paths it needs.
            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        ''' <summary>
        ''' There is one output, and SolveInstance writes straight into its volatile data rather
        ''' than going through DA.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_GenericParam("Tree", "T", "Sprout result")
        End Sub

#End Region


#Region " Methods "

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

            ' The whole tree is handled in the first iteration, and later iterations return.
            If (DA.Iteration > 0) Then Return

            ' Several values for S only raise an error message, and the solve goes on.
            If (Me.Params.Input(1).VolatileDataCount > 1) Then Me.AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "This component only accepts a single value for [S].")

            Dim Strip As Boolean
            ' If S yields no Boolean, the solve ends here, before the output is cleared, so no new
            ' tree is written on this solve.
            If Not DA.GetData(Of Boolean)(1, Strip) Then Return

            DA.DisableGapLogic()

            ' The loop below reads its paths from input_tree while output_tree is reshaped, so the
            ' two trees are kept as separate objects.
            Dim input_tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
            Dim output_tree As EH_Structure(Of IEH_Goo) = Params.Output(0).VolatileData
            ' Clearing first keeps branches from an earlier solve from mixing with the merged copy
            ' of the current input.
            output_tree.Clear()
            ' After the merge, output_tree holds the input's branches under their original paths,
            ' and each ExtrudePath call then splits one of those paths by item index.
            output_tree.MergeStructure(input_tree)

            ' Remember that collections cannot be altered when an enumeration is in progress.
            For Each path As EH_Path In input_tree.Paths
                ' Example: {0;0} holding 3 items becomes {0;0;0}, {0;0;1} and {0;0;2}.
                output_tree.ExtrudePath(path, Strip)
            Next

        End Sub

#End Region


#Region " Properties "

        ''' <summary>
        ''' The GUID is a constant, so every instance of this component reports the same id.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{10A8674B-F4BB-4fdf-A56E-94DC606ECF33}")
            End Get
        End Property

        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_SproutTree
            End Get
        End Property

        ''' <summary>
        ''' The help text is built from fragments, each ending in a &lt;BR&gt; tag and
        ''' ASSERT_Util.lf, and its worked example matches the paths SolveInstance produces.
        ''' </summary>
        Protected Overrides ReadOnly Property HelpDescription() As String
            Get
                Dim sHelp As String = ""

                sHelp &= "Typically, data items are stored in branches at specific index values " & _
                         "(0 for the first item, 1 for the second item, and so on and so forth) " & _
                         "and branches are stored in trees at specific branch paths, for example: {0;1}, " & _
                         "which indicates the second sub-branch of the first main branch. <BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "By Flattening a tree, all branching information is removed " & _
                         "and all the Data items in that tree are appended to a single branch. " & _
                         "Grafting is somewhat like the opposite of this operation; it creates a new branch " & _
                         "for every single data item. " & _
                         "For example, imagine we have a tree with 2 branches: <BR><BR>" & _
                         ASSERT_Util.lf

                ' Two input branches, each with three items, give the 2 × 3 = 6 grafted branches
                ' listed further down.
                sHelp &= "A = {0;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "B = {0;1}<BR><BR>" & _
                         ASSERT_Util.lf

                sHelp &= "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " & _
                         ASSERT_Util.lf

                sHelp &= "When we graft this tree, we end up with 6 branches, each of which " & _
                         "contains only a single item: <BR><BR>" & _
                         ASSERT_Util.lf

                ' Each new path is its old branch path with the item index appended: item 2 of
                ' {0;1} becomes {0;1;2}.
                sHelp &= "Aa = {0;0;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "Ab = {0;0;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "Ac = {0;0;2}<BR>" & _
                         ASSERT_Util.lf & _
                         "Ba = {0;1;0}<BR>" & _
                         ASSERT_Util.lf & _
                         "Bb = {0;1;1}<BR>" & _
                         ASSERT_Util.lf & _
                         "Bc = {0;1;2}"

                Return sHelp
            End Get
        End Property

#End Region

    End Class

End Namespace
