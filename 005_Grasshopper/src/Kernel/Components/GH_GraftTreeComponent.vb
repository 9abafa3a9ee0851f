Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters


Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Represents the GH_GraftTreeComponent object.
  ''' </summary>
  Public Class GH_GraftTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_GraftTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Graft Tree", "Graft", "Graft a data tree by adding an extra branch for every item.", "Sets", "Tree")

      ' The flag fields are already initialised to True when this runs, so a new instance starts
      ' with no message. Calling UpdateMessage here keeps the label in step with the flags from
      ' the start.
      UpdateMessage()
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to graft", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Grafted data tree", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      DA.DisableGapLogic()

      ' DirectCast throws if the parameter data is not a GH_Structure(Of IGH_Goo). Both trees are
      ' used whole, straight from the parameters rather than through DA.
      Dim [IN] As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim GR As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      ' Clear first so that nothing left in the output tree mixes with the branches of this input.
      GR.Clear()
      ' The graft is applied to GR, never to [IN].
      GR.MergeStructure([IN])

      ' The flags combine into one mode. Both True gives GraftNullItems Or GraftEmptyLists, only
      ' nulls gives GraftNullItems, and both False gives None.
      Dim mode As GH_GraftMode = GH_GraftMode.None
      If (m_includeNullItems) Then mode = GH_GraftMode.GraftNullItems
      If (m_includeEmptyLists) Then mode = mode Or GH_GraftMode.GraftEmptyLists
      GR.Graft(mode)

    End Sub

    ''' <summary>
    ''' These defaults are the same as the ones Read falls back to, so a component saved without
    ''' these keys grafts both nulls and empty lists.
    ''' </summary>
    Private m_includeNullItems As Boolean = True
    Private m_includeEmptyLists As Boolean = True

    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      Dim itm1 As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Include Null Items", Sub(s, e) Menu_IncludeNullItemsClicked(s, e), True, m_includeNullItems)
      itm1.ToolTipText = "When checked, nulls in the input tree will be grafted as well"
      Dim itm2 As System.Windows.Forms.ToolStripMenuItem = Menu_AppendItem(menu, "Include Empty Lists", Sub(s, e) Menu_IncludeEmptyListsClicked(s, e), True, m_includeEmptyLists)
      itm2.ToolTipText = "When checked, empty branches in the input tree will be grafted as well"
    End Sub

    Private Sub Menu_IncludeNullItemsClicked(sender As Object, e As EventArgs)
      ' The undo event is recorded before the flag flips, so undo restores the earlier setting.
      ' The solution is then expired so the output is recomputed with the new mode.
      RecordUndoEvent("Graft Filter")
      m_includeNullItems = Not m_includeNullItems
      UpdateMessage()
      ExpireSolution(True)
    End Sub
    Private Sub Menu_IncludeEmptyListsClicked(sender As Object, e As EventArgs)
      RecordUndoEvent("Graft Filter")
      m_includeEmptyLists = Not m_includeEmptyLists
      UpdateMessage()
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' A message appears only when a filter is active. "Filter Lists" means empty lists are
    ''' excluded, "Filter items" means nulls are excluded, and both excluded gives "Filter both".
    ''' </summary>
    Private Sub UpdateMessage()
      Dim msg As String = Nothing
      If (m_includeNullItems) Then
        If (m_includeEmptyLists) Then
          msg = Nothing
        Else
          msg = "Filter Lists"
        End If
      Else
        If (m_includeEmptyLists) Then
          msg = "Filter items"
        Else
          msg = "Filter both"
        End If
      End If
      Me.Message = msg
    End Sub

    ''' <summary>
    ''' Exposure, determines where on the toolbar this component should sit.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{87E1D9EF-088B-4d30-9DDA-8A7448A17329}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, 1 for the second item, and so on and so forth) and branches are stored in trees at specific branch paths, for example: {0;1}, which indicates the second sub-branch of the first main branch. <BR><BR>" & Environment.NewLine &
               "By Flattening a tree, all branching information is removed and all the Data items in that tree are appended to a single branch. Grafting is somewhat like the opposite of this operation; it creates a new branch for every single data item. For example, imagine we have a tree with 2 branches: <BR><BR>" & Environment.NewLine &
               "A = {0;0}<BR>" & Environment.NewLine & "B = {0;1}<BR><BR>" & Environment.NewLine &
               "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " & Environment.NewLine &
               "When we graft this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" & Environment.NewLine &
               "Aa = {0;0;0}<BR>" & Environment.NewLine &
               "Ab = {0;0;1}<BR>" & Environment.NewLine &
               "Ac = {0;0;2}<BR>" & Environment.NewLine &
               "Ba = {0;1;0}<BR>" & Environment.NewLine &
               "Bb = {0;1;1}<BR>" & Environment.NewLine &
               "Bc = {0;1;2}"
      End Get
    End Property

    ''' <summary>
    ''' These key names must stay the same as the ones Read looks up.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("IncludeNullItems", Me.m_includeNullItems)
      writer.SetBoolean("IncludeEmptyLists", Me.m_includeEmptyLists)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Reset to the defaults before reading, so a missing key gives True rather than keeping
      ' whatever this instance held before.
      Me.m_includeNullItems = True
      Me.m_includeEmptyLists = True
      reader.TryGetBoolean("IncludeNullItems", Me.m_includeNullItems)
      reader.TryGetBoolean("IncludeEmptyLists", Me.m_includeEmptyLists)
      ' The flags may have changed, so the message is refreshed before the base read.
      UpdateMessage()
      Return MyBase.Read(reader)
    End Function
  End Class

End Namespace
