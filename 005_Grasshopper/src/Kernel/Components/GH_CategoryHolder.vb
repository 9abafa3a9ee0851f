' Builds the Grasshopper components for the Sets/Tree category, which reshape data trees: prune
' branches by item count, graft, simplify paths, flatten, unflatten against a guide tree and trim
' path depth. Most SolveInstance methods skip the per-item data access and work on whole
' GH_Structure(Of IGH_Goo) objects taken from the parameters' VolatileData. They clear the output
' structure, merge or append the input into it, and then apply one structural operation. Several
' return on any iteration after the first so that the whole tree is processed only once. The
' current Graft component keeps two toggles in fields, which drive its menu, its Message text, its
' graft mode and its saved file state through Write and Read.
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Keeps only the branches whose item count lies in the inclusive range from Minimum to Maximum.
  ''' It removes the others from a copy of the input that is built in the output parameter's
  ''' volatile data.
  ''' </summary>
  Public Class GH_PruneTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Prune Tree", "Prune", "Remove small branches from a Data Tree.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to prune", GH_ParamAccess.tree)
      ' The default of 0 removes nothing on the lower side, because no branch can have fewer than
      ' zero items.
      pManager.AddIntegerParameter("Minimum", "N0", "Remove branches with fewer than N0 items.", GH_ParamAccess.item, 0)
      ' SolveInstance replaces a zero or negative value with Int32.MaxValue, so with both defaults
      ' at 0 no branch is removed on either side.
      pManager.AddIntegerParameter("Maximum", "N1", "Remove branches with more than N1 items (use zero to ignore upper limit).", GH_ParamAccess.item, 0)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Pruned tree", GH_ParamAccess.tree)
    End Sub
    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Disable Gap Logic
      DA.DisableGapLogic()

      Dim Minimum As Integer
      Dim Maximum As Integer

      ' The tree input and the output are handled whole through Params, so later iterations, which
      ' extra N0 or N1 values cause, would only repeat the work.
      If (DA.Iteration > 0) Then Return

      'Check Number of Inputs
      If Params.Input(1).VolatileDataCount > 1 Then
        ' The error is recorded but the solve goes on, using the value that GetData returns on
        ' iteration 0.
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "This component only accepts a single value for [N0].")
      End If
      If Params.Input(2).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "This component only accepts a single value for [N1].")
      End If

      'Get Inputs
      If (Not DA.GetData(1, Minimum)) Then Return
      ' If either limit has no data, the method returns before the output is cleared or rebuilt.
      If (Not DA.GetData(2, Maximum)) Then Return

      'Check Inputs
      If Maximum <= 0 Then Maximum = Int32.MaxValue

      'Collect from Params
      Dim DataTree = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      ' The output is filled by writing straight into this structure instead of through
      ' DA.SetDataTree.
      Dim LeanTree = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' Clearing first stops branches from an earlier solution from surviving alongside the newly
      ' merged ones.
      LeanTree.Clear()
      LeanTree.MergeStructure(DataTree)

      'Clean up Leaftree
      For i As Integer = LeanTree.PathCount - 1 To 0 Step -1
        ' The loop runs from the last index down, so each RemovePath only shifts entries that have
        ' already been visited. Example: counts [0, 2, 5] with Minimum 1 and Maximum 4 remove
        ' index 2 (5 > 4), keep index 1 and remove index 0 (0 < 1).
        Dim itemCount As Integer = LeanTree.Branches(i).Count
        Dim path As Data.GH_Path = LeanTree.Paths(i)

        ' A branch is kept only when Minimum <= itemCount <= Maximum. With Minimum 2 and a
        ' negative Maximum, only the branches with 0 or 1 items are removed.
        If itemCount < Minimum Then
          LeanTree.RemovePath(path)
        ElseIf itemCount > Maximum Then
          LeanTree.RemovePath(path)
        End If

      Next

    End Sub

#Region "Component Membors"

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_PruneTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{FE769F85-8900-45dd-BA11-EC9CD6C778C6}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
      Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property
#End Region

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Removes all branches from a Tree that carry a special number of Data items. You can supply both a lower and an upper limit for branch pruning. <BR><BR>" + Environment.NewLine +
          "By default, both limits are set to zero, which indicates that only empty branches will be pruned. If you raise the upper limit to 3, then all branches which contain 3 items or less will be pruned. <BR><BR>" + Environment.NewLine +
          "Similary, if (lower=5 & upper=9) then all branches that contain between (and including) 5 and 9 items will be removed. <BR><BR>" + Environment.NewLine +
          "If the upper limit is set to a negative value, it will not be taken into account. Hence, a limit setting of (lower=6 & upper=-1) will remove all branches which contain more than 5 items."
      End Get
    End Property
  End Class

  ''' <summary>
  ''' A hidden graft variant. It grafts path by path and takes a Strip boolean input in place of
  ''' menu toggles. Its output is registered with item access, while the solve writes a whole tree
  ''' into the output's volatile data.
  ''' </summary>
  Public Class GH_GraftTreeComponent_OBSOLETE
    Inherits GH_Component
    Public Sub New()
      MyBase.New("Graft Tree", "Graft", "Graft a tree by adding an extra branch for every data item.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to graft", GH_ParamAccess.tree)
      pManager.AddBooleanParameter("Strip", "S", "Do not create branches for null items", GH_ParamAccess.item, False)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Graft result", GH_ParamAccess.item)
    End Sub
    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim Strip As Boolean

      ' Only the first iteration does work, because the tree is read and written whole through
      ' Params.
      If (DA.Iteration > 0) Then Return

      If Params.Input(1).VolatileDataCount > 1 Then
        ' The solve continues after this error, using the first Strip value.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [S].")
      End If
      If (Not DA.GetData(1, Strip)) Then Return

      ' Here gap logic is disabled only after the Strip input has been read. A missing Strip value
      ' returns before this point.
      DA.DisableGapLogic()

      Dim src As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim dst As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      'Grafting will mess up the structure we want to be ready with, and we risk overwriting data with Resync, hence we need to clear first.
      dst.Clear()
      dst.MergeStructure(src)

      ' Strip True leaves the mode at None. Strip False sets GraftNullItems.
      Dim gmode As GH_GraftMode = GH_GraftMode.None
      If Not Strip Then gmode = GH_GraftMode.GraftNullItems

      ' The loop walks the source's path list and makes one Graft call on dst for each original
      ' path, instead of walking dst, whose paths change as it is grafted.
      For Each path As Grasshopper.Kernel.Data.GH_Path In src.Paths
        ' Null items are grafted only when Strip is False. GraftEmptyLists is never set.
        dst.Graft(gmode, path)
      Next
    End Sub

#Region "Component Membors"

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{10A8674B-F4BB-4fdf-A56E-94DC606ECF33}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
#End Region

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, 1 for the second item, and so on and so forth) and branches are stored in trees at specific branch paths, for example: {0;1}, which indicates the second sub-branch of the first main branch. <BR><BR>" + Environment.NewLine +
          "By Flattening a tree, all branching information is removed and all the Data items in that tree are appended to a single branch. Grafting is somewhat like the opposite of this operation; it creates a new branch for every single data item. For example, imagine we have a tree with 2 branches: <BR><BR>" + Environment.NewLine +
          "A = {0;0}<BR>" + Environment.NewLine +
          "B = {0;1}<BR><BR>" + Environment.NewLine +
          "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " + Environment.NewLine +
          "When we graft this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" + Environment.NewLine +
          "Aa = {0;0;0}<BR>" + Environment.NewLine +
          "Ab = {0;0;1}<BR>" + Environment.NewLine +
          "Ac = {0;0;2}<BR>" + Environment.NewLine +
          "Ba = {0;1;0}<BR>" + Environment.NewLine +
          "Bb = {0;1;1}<BR>" + Environment.NewLine +
          "Bc = {0;1;2}"
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Grafts the whole tree in one call, with the graft mode built from two menu toggles instead of
  ''' inputs. The toggles are saved with the file and are summarised in the component's Message.
  ''' </summary>
  Public Class GH_GraftTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Graft Tree", "Graft", "Graft a data tree by adding an extra branch for every item.", "Sets", "Tree")
      ' Field initializers run before this line in VB, so UpdateMessage sees both flags True and
      ' clears the Message.
      UpdateMessage()
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to graft", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Grafted data tree", GH_ParamAccess.tree)
    End Sub
    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim src As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim dst As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      'Grafting will mess up the structure we want to be ready with, and we risk overwriting data with Resync, hence we need to clear first.
      dst.Clear()
      dst.MergeStructure(src)

      ' The flags are OR-combined: both True gives GraftNullItems Or GraftEmptyLists, and both
      ' False leaves None.
      Dim gmode As GH_GraftMode = GH_GraftMode.None
      If Me.m_includeNullItems Then gmode = gmode Or GH_GraftMode.GraftNullItems
      If Me.m_includeEmptyLists Then gmode = gmode Or GH_GraftMode.GraftEmptyLists

      ' With no path argument the whole structure is grafted at once, unlike the per-path loop in
      ' the obsolete variant.
      dst.Graft(gmode)
    End Sub
    ''' <summary>
    ''' Each item's checked state mirrors its field, so the menu always shows the current setting
    ''' when it opens.
    ''' </summary>
    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
      Dim nulls As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Include Null Items", New EventHandler(AddressOf Me.Menu_IncludeNullItemsClicked), True, Me.m_includeNullItems)
      Dim lists As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Include Empty Lists", New EventHandler(AddressOf Me.Menu_IncludeEmptyListsClicked), True, Me.m_includeEmptyLists)

      nulls.ToolTipText = "When checked, nulls in the input tree will be grafted as well"
      lists.ToolTipText = "When checked, empty branches in the input tree will be grafted as well"
    End Sub
    Private Sub Menu_IncludeNullItemsClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before the flag flips, so undo restores the earlier value.
      ' UpdateMessage then refreshes the label, and ExpireSolution(True) recomputes with the new
      ' mode.
      RecordUndoEvent("Graft Filter")
      Me.m_includeNullItems = Not Me.m_includeNullItems
      UpdateMessage()
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_IncludeEmptyListsClicked(sender As Object, e As EventArgs)
      ' Same order as the null-items handler: record undo, toggle, refresh the Message, then
      ' re-solve.
      RecordUndoEvent("Graft Filter")
      Me.m_includeEmptyLists = Not Me.m_includeEmptyLists
      UpdateMessage()
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Maps the four flag combinations to a short label. The all-inclusive default gives Nothing,
    ''' so no message is shown. Example: nulls included and empty lists excluded gives "Filter
    ''' Lists".
    ''' </summary>
    Private Sub UpdateMessage()
      'Sets up nicknames to display graft settings
      Dim nickname As String = Nothing

      'Nick example: Include Nulls; Remove Empty Lists
      If Me.m_includeNullItems Then
        If Me.m_includeEmptyLists Then
          nickname = Nothing  'Include (default)
        Else
          nickname = "Filter Lists"           'Remove Empty Lists; Keep Nulls
        End If
      Else
        If Me.m_includeEmptyLists Then
          nickname = "Filter items"         'Remove Nulls; Keep Empty Lists
        Else
          nickname = "Filter both"            'Remove Empty Lists; Remove Nulls
        End If
      End If

      ' The Message is set on every call, so turning both flags back on clears any label shown
      ' before.
      Me.Message = nickname
    End Sub

#Region "Component Membors"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{87E1D9EF-088B-4d30-9DDA-8A7448A17329}")
      End Get
    End Property
#End Region
    ''' <summary>
    ''' Both flags are stored under fixed keys that Read looks up. Base data is written after them.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetBoolean("IncludeNullItems", Me.m_includeNullItems)
      writer.SetBoolean("IncludeEmptyLists", Me.m_includeEmptyLists)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' The flags are reset to True, the same as their initializers, before any stored values are
      ' applied, so missing keys fall back to the defaults.
      Me.m_includeNullItems = True
      Me.m_includeEmptyLists = True
      reader.TryGetBoolean("IncludeNullItems", Me.m_includeNullItems)
      reader.TryGetBoolean("IncludeEmptyLists", Me.m_includeEmptyLists)

      ' The constructor set the Message for the default flags, so it must be rebuilt once the
      ' loaded values are in place.
      UpdateMessage()

      Return MyBase.Read(reader)
    End Function
    ''' <summary>
    ''' Both default to True, which grafts nulls and empty lists and matches the cleared Message.
    ''' </summary>
    Protected m_includeNullItems As Boolean = True
    Protected m_includeEmptyLists As Boolean = True

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, 1 for the second item, and so on and so forth) and branches are stored in trees at specific branch paths, for example: {0;1}, which indicates the second sub-branch of the first main branch. <BR><BR>" + Environment.NewLine +
          "By Flattening a tree, all branching information is removed and all the Data items in that tree are appended to a single branch. Grafting is somewhat like the opposite of this operation; it creates a new branch for every single data item. For example, imagine we have a tree with 2 branches: <BR><BR>" + Environment.NewLine +
          "A = {0;0}<BR>" + Environment.NewLine +
          "B = {0;1}<BR><BR>" + Environment.NewLine +
          "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " + Environment.NewLine +
          "When we graft this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" + Environment.NewLine +
          "Aa = {0;0;0}<BR>" + Environment.NewLine +
          "Ab = {0;0;1}<BR>" + Environment.NewLine +
          "Ac = {0;0;2}<BR>" + Environment.NewLine +
          "Ba = {0;1;0}<BR>" + Environment.NewLine +
          "Bb = {0;1;1}<BR>" + Environment.NewLine +
          "Bc = {0;1;2}"
      End Get
    End Property
  End Class

  ''' <summary>
  ''' A hidden simplify variant. It copies every path's indices into lists, removes the leading
  ''' indices that all paths share, and rebuilds the tree with the same branches under the shortened
  ''' paths.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Simplify Tree", "Simplify", "Simplify a tree by removing the overlap shared amongst all branches.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Tree to simplify.", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Simplified tree.", GH_ParamAccess.tree)
    End Sub
    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      'Disable Gap Logic
      DA.DisableGapLogic()

      ' Later iterations return at once, so the output is built only on the first pass.
      If (DA.Iteration > 0) Then Return

      'Collect from Params
      Dim Tree = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim LeanTree = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      LeanTree.Clear()

      ' An empty input leaves the cleared output empty.
      If Tree.IsEmpty Then Return
      ' A single branch has no other path to compare with, so it is merged and flattened under
      ' path {0}. Example: {0;1;2} holding 5 items becomes {0} holding the same 5 items.
      If Tree.PathCount = 1 Then
        LeanTree.MergeStructure(Tree)
        LeanTree.Flatten(New Data.GH_Path(0))
        Return
      End If

      'Jag-niche Solution Method
      Dim [Structure] As New List(Of List(Of Integer))
      ' Index i here matches Tree.Branches(i) in the rebuild loop, so the order of paths must not
      ' change between the two loops.
      For i = 0 To Tree.PathCount - 1
        Dim subList As New List(Of Integer)
        subList.AddRange(Tree.Path(i).Indices)
        [Structure].Add(subList)
      Next

      'Collapse Overlapping Commonality
      Do
        ' -1 marks that no leading index has been seen yet on this pass. The commonItem < 0 test
        ' depends on that.
        Dim commonItem As Integer = -1

        For Each subList In [Structure]
          ' Stopping when any path has one index left keeps every rebuilt path at least one index
          ' long.
          If subList.Count = 1 Then GoTo Finished
          If commonItem < 0 Then
            commonItem = subList.Item(0)
          ElseIf commonItem <> subList.Item(0) Then
            GoTo Finished
          End If
        Next

        ' Reached only when every path shares its first index, which is then removed from all of
        ' them. Example: {0;0;1} and {0;0;2} become {0;1} and {0;2}, then {1} and {2}, and the
        ' next pass stops on length 1.
        For Each subList In [Structure]
          subList.RemoveAt(0)
        Next

      Loop

' The Do loop has no exit condition of its own, so this label, reached through GoTo, is its only
' way out.
Finished:

      'Rebuild Collapsed Tree
      For i = 0 To [Structure].Count - 1
        ' Each shortened index list becomes the new path for the branch at the same position in
        ' the input.
        Dim pathItems As Integer() = [Structure](i).ToArray
        Dim path As New GH_Path(pathItems)
        ' Branches are appended in input order. Example: {0;1;0} and {0;2;1} lose their shared 0
        ' and hold their items under {1;0} and {2;1}.
        LeanTree.AppendRange(Tree.Branches(i), path)
      Next

    End Sub
#Region "Component Membors"

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{06B3086C-1E9D-41c2-BCFC-BB843156196E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
#End Region

    Protected Overrides ReadOnly Property HelpDescription As String
      Get
        Return "Simplify a tree by removing the overlap shared amongst all branches. Imagine a tree with six branches: <BR><BR>" + Environment.NewLine +
          "A = {0;1;0}<BR>" + Environment.NewLine +
          "B = {0;1;1}<BR>" + Environment.NewLine +
          "C = {0;1;2}<BR>" + Environment.NewLine +
          "D = {0;2;0}<BR>" + Environment.NewLine +
          "E = {0;2;1}<BR>" + Environment.NewLine +
          "F = {0;3;0}<BR><BR>" + Environment.NewLine +
          "As you can see all these branches share the same first index (0). Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" + Environment.NewLine +
          "A = {1;0}<BR>" + Environment.NewLine +
          "B = {1;1}<BR>" + Environment.NewLine +
          "C = {1;2}<BR>" + Environment.NewLine +
          "D = {2;0}<BR>" + Environment.NewLine +
          "E = {2;1}<BR>" + Environment.NewLine +
          "F = {3;0}<BR><BR>" + Environment.NewLine +
          "Overlap is only valid if it is continuous from the first index in the path. " +
          "For example, if all the branches also happened to have the same final index, " +
          "it would not count as an overlap since they differ before that final index."
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Simplifies a duplicate of the input tree with the structure's own Simplify method and sets the
  ''' result through DA.SetDataTree, instead of writing into the output's volatile data.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent
      Inherits GH_Component
      Public Sub New()
          MyBase.New("Simplify Tree", "Simplify", "Simplify a data tree by removing the overlap shared amongst all branches.", "Sets", "Tree")
      End Sub
      Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
          pManager.AddGenericParameter("Tree", "T", "Data tree to simplify.", GH_ParamAccess.tree)
          ' Drives the choice between CollapseAllOverlaps and CollapseLeadingOverlaps in
          ' SolveInstance.
          pManager.AddBooleanParameter("Front", "F", "Limit path collapse to indices at the start of the path only.", GH_ParamAccess.item, False)
      End Sub
      Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
          pManager.AddGenericParameter("Tree", "T", "Simplified data tree.", GH_ParamAccess.tree)
      End Sub
      ''' <summary>
      ''' This is the method that actually does the work.
      ''' </summary>
      ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
      Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
          'Disable Gap Logic
          DA.DisableGapLogic()

          ' Only the first iteration runs, so extra Front values do not cause repeat work.
          If (DA.Iteration > 0) Then Return

          'Collect from Params
          Dim inputTree = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
          ' Simplify runs on this duplicate rather than on the input parameter's own structure.
          Dim tree = inputTree.ShallowDuplicate()

          Dim ff As Boolean = False
          ' Without a Front value the method returns and sets no output tree.
          If Not DA.GetData(Of Boolean)(1, ff) Then Return

          ' Front False collapses all overlaps. Front True restricts the collapse to indices at
          ' the start of each path.
          Dim smOption = GH_SimplificationMode.CollapseAllOverlaps
          If ff Then smOption = GH_SimplificationMode.CollapseLeadingOverlaps

          tree.Simplify(smOption)
          DA.SetDataTree(0, tree)
      End Sub

#Region "Component Membors"

      Public Overrides ReadOnly Property Exposure As GH_Exposure
          Get
              Return GH_Exposure.primary Or GH_Exposure.dropdown
          End Get
      End Property
      ''' <summary>
      ''' Provides an Icon for the component.
      ''' </summary>
      Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
          Get
              Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
          End Get
      End Property

      ''' <summary>
      ''' Gets the unique ID for this component. Do not change this ID after release.
      ''' </summary>
      Public Overrides ReadOnly Property ComponentGuid() As Guid
          Get
              Return New Guid("{1303DA7B-E339-4e65-A051-82C4DCE8224D}")
          End Get
      End Property
      ''' <summary>
      ''' This override and the two that follow only call the base implementation and add no
      ''' behaviour.
      ''' </summary>
      Public Overrides Sub AddedToDocument(document As GH_Document)
          MyBase.AddedToDocument(document)
      End Sub
      Public Overrides Sub RemovedFromDocument(document As GH_Document)
          MyBase.RemovedFromDocument(document)
      End Sub
      Public Overrides Sub MovedBetweenDocuments(oldDocument As GH_Document, newDocument As GH_Document)
          MyBase.MovedBetweenDocuments(oldDocument, newDocument)
      End Sub

#End Region
      Protected Overrides ReadOnly Property HelpDescription As String
          Get
              Return "Simplify a tree by removing the overlap shared amongst all branches. Imagine a tree with six branches: <BR><BR>" + Environment.NewLine +
                  "A = {0;1;0}<BR>" + Environment.NewLine +
                  "B = {0;1;1}<BR>" + Environment.NewLine +
                  "C = {0;1;2}<BR>" + Environment.NewLine +
                  "D = {0;2;0}<BR>" + Environment.NewLine +
                  "E = {0;2;1}<BR>" + Environment.NewLine +
                  "F = {0;3;0}<BR><BR>" + Environment.NewLine +
                  "As you can see all these branches share the same first index (0). Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" + Environment.NewLine +
                  "A = {1;0}<BR>" + Environment.NewLine +
                  "B = {1;1}<BR>" + Environment.NewLine +
                  "C = {1;2}<BR>" + Environment.NewLine +
                  "D = {2;0}<BR>" + Environment.NewLine +
                  "E = {2;1}<BR>" + Environment.NewLine +
                  "F = {3;0}<BR><BR>"
          End Get
      End Property
  End Class

  ''' <summary>
  ''' A hidden flatten variant with no target path input. It merges the input into the cleared
  ''' output and flattens it in place.
  ''' </summary>
  Public Class GH_FlattenTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Flatten Tree", "Flatten", "Removes all branching information from a data tree.", "Sets", "Tree")
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data stream to flatten", GH_ParamAccess.tree)
      pManager(0).Access = GH_ParamAccess.tree
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Squished data", GH_ParamAccess.tree)
    End Sub
    ''' <summary>
    ''' There is no iteration guard here. The work is all done on the whole structures held by the
    ''' parameters.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim src As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim dst As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      DA.DisableGapLogic()

      dst.Clear()
      dst.MergeStructure(src)
      ' No target path is passed, unlike the current component, which hands Flatten its Path
      ' input.
      dst.Flatten(Nothing)
    End Sub

#Region "Component Membors"
    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{A13FCD5D-81AF-4337-A32E-28DD7E23AE4C}")
      End Get
    End Property
#End Region

  End Class

  ''' <summary>
  ''' Flattens the input into one branch under a path chosen by the Path input, which defaults to
  ''' {0}.
  ''' </summary>
  Public Class GH_FlattenTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Flatten Tree", "Flatten", "Flatten a data tree by removing all branching information.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to flatten", GH_ParamAccess.tree)
      pManager.AddPathParameter("Path", "P", "Path of flattened tree", GH_ParamAccess.[item])
      ' AddPathParameter is expected to have created a Param_StructurePath, and the cast depends
      ' on it. The persistent {0} is used when nothing is connected to P.
      DirectCast(pManager(1), Param_StructurePath).SetPersistentData(New GH_StructurePath(New GH_Path(0)))
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Flattened data tree", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim pt As GH_StructurePath = Nothing
      ' OrElse short-circuits, so IsValid is not read on the Nothing left by a failed GetData. In
      ' both cases the output is not cleared.
      If Not DA.GetData(1, pt) OrElse Not pt.IsValid Then
        Return
      End If

      DA.DisableGapLogic()

      Dim Tree As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim LeanTree As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      LeanTree.Clear()
      ' The input is merged into the cleared output and flattened there, so the input's own
      ' structure is not the one flattened.
      LeanTree.MergeStructure(Tree)
      LeanTree.Flatten(pt.Value)
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{F80CFE18-9510-4b89-8301-8E58FAF423BB}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Refills branches in the guide tree's order. It takes the flattened items of the input in
  ''' sequence and gives each guide path as many items as the guide branch holds.
  ''' </summary>
  Public Class GH_UnflattenTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Unflatten Tree", "Unflatten", "Unflatten a data tree by moving items back into branches.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to unflatten", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Guide", "G", "Guide data tree that defines the path layout", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Unflattened data tree", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim tree As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim guide As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(1).VolatileData, GH_Structure(Of IGH_Goo))
      Dim unfl As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' The output is cleared first, so an empty input or guide ends with an empty output.
      unfl.Clear()

      If tree.PathCount = 0 OrElse guide.PathCount = 0 Then
        Return
      End If

      ' All items are gathered into one list in order. Each guide branch below consumes items from
      ' its front.
      Dim items As List(Of IGH_Goo) = New List(Of IGH_Goo)(tree.AllData(False))

      For i As Integer = 0 To guide.PathCount - 1
        Dim path As GH_Path = guide.Path(i)
        ' Only the guide branch's count matters. Its items are never copied.
        Dim size As Integer = guide.Branch(i).Count

        ' The check runs before GetRange, which would throw if asked for more items than remain.
        ' Branches already appended stay in the output when it returns.
        If items.Count < size Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Flattened tree has fewer items than guide tree.")
          Return
        End If

        ' Example: 5 items and guide branches of sizes 2 and 3 give items 0 to 1 under the first
        ' guide path and items 2 to 4 under the second.
        Dim part As List(Of IGH_Goo) = items.GetRange(0, size)
        items.RemoveRange(0, size)

        unfl.AppendRange(part, path)
      Next

      ' Leftover items are reported but not placed, while the branches built so far are kept.
      If items.Count > 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Flattened tree has more items than guide tree.")
      End If
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_UnflattenTree_24x24
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{B8E2AA8F-8830-4EE1-BB59-613EA279C281}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Shortens every path by a fixed number of indices and appends each branch under its shortened
  ''' path, so branches that end up with the same path are merged into one.
  ''' </summary>
  Public Class GH_TrimTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Trim Tree", "Trim", "Reduce the complexity of a tree by merging the outermost branches.", "Sets", "Tree")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to flatten", GH_ParamAccess.tree)
      ' The default of 1 removes one index from each path.
      pManager.AddIntegerParameter("Depth", "D", "Number of outermost branches to merge", GH_ParamAccess.item, 1)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Trimmed data tree", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Any iteration after the first adds a warning and returns, so only the first Depth value is
      ' used.
      If DA.Iteration > 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This component only accepts a snigle number for Depth")
        Return
      End If

      Dim trimDepth As Integer = 0
      If Not DA.GetData(1, trimDepth) Then
        Return
      End If
      ' Zero passes, and it copies paths unchanged. Only negative values are rejected.
      If trimDepth < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], "Depth has to be a positive integer")
        Return
      End If

      DA.DisableGapLogic()

      Dim tree As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim trim As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      trim.Clear()

      Dim cull As Integer = 0

      ' Branches are visited in path order, which fixes the item order inside each merged branch.
      For i As Integer = 0 To tree.PathCount - 1

        Dim path As GH_Path = tree.Path(i)
        Dim branch As List(Of IGH_Goo) = tree.Branches(i)

        ' A path with no more indices than the depth would have none left, so its branch is
        ' dropped and counted. Example: with depth 1, {0} is dropped and {0;2} is kept.
        If path.Length <= trimDepth Then
          cull += 1
          Continue For
        End If

        ' CullElement is applied trimDepth times, once per index removed. Example: with depth 1,
        ' {0;0} holding [a,b] and {0;1} holding [c] both become {0}, holding [a,b,c].
        For j As Integer = 1 To trimDepth
          path = path.CullElement()
        Next

        trim.AppendRange(branch, path)
      Next

      ' A single dropped branch gets its own singular message. More than one reports the count.
      If cull = 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for one branch, it has been omitted")
      ElseIf cull > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for " & cull & " branches, they were omitted")
      End If
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TrimTree_24x24
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1177D6EE-3993-4226-9558-52B7FD63E1E3}")
      End Get
    End Property
  End Class
End Namespace
