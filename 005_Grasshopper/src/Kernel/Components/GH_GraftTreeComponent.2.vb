' Grafts a tree so that each item sits in a branch of its own. Two context-menu toggles decide
' whether null items and empty branches are also grafted. The two Boolean fields are the shared
' state. Each menu handler records an undo event, flips its field, refreshes Message and expires
' the solution. SolveInstance turns the fields into a GH_GraftMode flag set, and Write and Read
' store them under fixed keys. UpdateMessage has to run after any change to the fields, including
' in the constructor and after Read, so that the label on the component matches the settings.
Imports System
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component to graft a data tree.
  ''' </summary>
  Public Class GH_GraftTreeComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("移植", "移植", "通过为每个项目添加额外分支来移植树.", "集合", "树")
      ' Both fields start True, so this call sets Message to Nothing and no label is shown.
      UpdateMessage()
    End Sub

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要移植的树", "T", "要移植的树", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("移植后的树", "T", "移植后的树", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim T As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim O As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      O.Clear()
      O.MergeStructure(T)
      ' The flags are combined with Or. The defaults give GraftNullItems Or GraftEmptyLists, and
      ' with both toggles off the mode stays None.
      Dim md As GH_GraftMode = GH_GraftMode.None
      If m_includeNullItems Then
        md = md Or GH_GraftMode.GraftNullItems
      End If

      If m_includeEmptyLists Then
        md = md Or GH_GraftMode.GraftEmptyLists
      End If

      ' Graft is called with no path, so it applies to the whole merged structure. For example,
      ' {0;1} holding 3 items becomes {0;1;0}, {0;1;1} and {0;1;2}.
      O.Graft(md)
    End Sub

#Region "Menu Items"
    ''' <summary>
    ''' True is the default for both fields. Read also resets them to True before it tries the
    ''' stored values.
    ''' </summary>
    Private m_includeNullItems As Boolean = True
    Private m_includeEmptyLists As Boolean = True

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As ToolStripDropDown)
      ' The check state of each item is taken from its field when the menu is built, so the check
      ' marks show the current settings.
      Dim npi As ToolStripMenuItem = Menu_AppendItem(menu, "包括空项", AddressOf Menu_IncludeNullItemsClicked, True, m_includeNullItems)
      Dim epi As ToolStripMenuItem = Menu_AppendItem(menu, "包括空列表", AddressOf Menu_IncludeEmptyListsClicked, True, m_includeEmptyLists)

      npi.ToolTipText = "选中时，输入树中的空值也将被移植"
      epi.ToolTipText = "选中后，输入树中的空分支也将被移植"
    End Sub

    Private Sub Menu_IncludeNullItemsClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo event is recorded before the field flips, so undo captures the earlier value.
      ' ExpireSolution(True) then recomputes with the new mode.
      RecordUndoEvent("Graft Filter")
      m_includeNullItems = Not m_includeNullItems
      UpdateMessage()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' This handler mirrors the null-item handler in the same order: undo, toggle, message,
    ''' recompute.
    ''' </summary>
    Private Sub Menu_IncludeEmptyListsClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Graft Filter")
      m_includeEmptyLists = Not m_includeEmptyLists
      UpdateMessage()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Maps the two toggles to a label: both on gives no label, nulls on with lists off gives
    ''' "Filter Lists", nulls off with lists on gives "Filter items", and both off gives "Filter
    ''' both".
    ''' </summary>
    Private Sub UpdateMessage()
      Dim msg As String = Nothing

      If m_includeNullItems Then
        If m_includeEmptyLists Then
          msg = Nothing
        Else
          msg = "Filter Lists"
        End If
      Else
        If m_includeEmptyLists Then
          msg = "Filter items"
        Else
          msg = "Filter both"
        End If
      End If

      Message = msg
    End Sub
#End Region

    ''' <summary>
    ''' Exposure in Grasshopper interface
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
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
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{87E1D9EF-088B-4d30-9DDA-8A7448A17329}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the detailed description of this component.
    ''' </summary>
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, " & _
               "1 for the second item, and so on and so forth) and branches are stored in trees at specific " & _
               "branch paths, for example: {0;1}, which indicates the second sub-branch of the first main " & _
               "branch. <BR><BR>" & Environment.NewLine & "By Flattening a tree, all branching information is removed and all the Data " & _
               "items in that tree are appended to a single branch. Grafting is somewhat like the opposite of " & _
               "this operation; it creates a new branch for every single data item. For example, imagine we " & _
               "have a tree with 2 branches: <BR><BR>" & Environment.NewLine & "A = {0;0}<BR>" & Environment.NewLine & "B = {0;1}<BR><BR>" & Environment.NewLine & _
               "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " & Environment.NewLine & "When we graft " & _
               "this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" & Environment.NewLine & _
               "Aa = {0;0;0}<BR>" & Environment.NewLine & "Ab = {0;0;1}<BR>" & Environment.NewLine & "Ac = {0;0;2}<BR>" & Environment.NewLine & "Ba = {0;1;0}<BR>" & Environment.NewLine & _
               "Bb = {0;1;1}<BR>" & Environment.NewLine & "Bc = {0;1;2}"
      End Get
    End Property


    ''' <summary>
    '''  Serialize this instance to a Grasshopper writer object.
    ''' </summary>
    ''' <seealso cref="Read"></seealso>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' These keys must match the ones Read looks up, or saved settings will not load back.
      writer.SetBoolean("IncludeNullItems", m_includeNullItems)
      writer.SetBoolean("IncludeEmptyLists", m_includeEmptyLists)

      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    '''  Deserialize this instance from a Grasshopper reader object.
    ''' </summary>
    ''' <seealso cref="Write"></seealso>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The defaults are restored first so that both fields start at True before the stored values
      ' are tried.
      m_includeNullItems = True
      m_includeEmptyLists = True

      reader.TryGetBoolean("IncludeNullItems", m_includeNullItems)
      reader.TryGetBoolean("IncludeEmptyLists", m_includeEmptyLists)

      ' The fields may have changed here without going through a menu handler, so the label is
      ' refreshed explicitly.
      UpdateMessage()

      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
