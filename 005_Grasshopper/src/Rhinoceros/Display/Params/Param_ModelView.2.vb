' Holds view frames, which can be taken from ViewportInfo data, typed on the command line, or
' chosen from a menu list. In the menu, a combo box picks the source: named views, model viewports
' or page layouts. Its index is passed to RefreshList, which rebuilds the list box and selects the
' entries whose ReferenceID matches the stored data. Selecting entries in the list box replaces
' the persistent data and expires the solution. The parameter can also draw previews of its data
' and bake it into a Rhino document.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display.Types

Namespace Grasshopper.Rhinoceros.Display.Params

''' <summary> View parameter </summary>
Public Class Param_ModelView
  Inherits GH_PersistentGeometryParam(Of GH_ModelView)
  Implements IGH_PreviewObject
  Implements IGH_BakeAwareObject


#Region "Instance fields"
  ''' <summary>
  ''' Backs Hidden and is false by default, so preview is on.
  ''' </summary>
  Private m_hidden As Boolean = False
#End Region


#Region "Parameter setup"
  Public Sub New()
    MyBase.New(New GH_InstanceDescription("View", "View", "Contains a collection of view frames", "Params", "Geometry"))
  End Sub

  Protected Overrides Function InstantiateT() As GH_ModelView
    Return New GH_ModelView
  End Function

  ''' <summary>
  ''' Only ViewportInfo is converted here, by wrapping it in a new GH_ModelView; every other input
  ''' returns Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(data As Object) As GH_ModelView
    If TypeOf data Is Rhino.DocObjects.ViewportInfo Then
      Return New GH_ModelView(TryCast(data, Rhino.DocObjects.ViewportInfo))
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Pressing Enter without typing takes the active view's main viewport by Id and name. A typed
  ''' name is looked up among the named views: a negative index means no match, and that ends as
  ''' cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelView) As GH_GetterResult
    Dim go As New Rhino.Input.Custom.GetString
    go.SetCommandPrompt("Named View Name")
    go.SetCommandPromptDefault("Active View")
    go.AcceptNothing(True)
    Select Case go.Get
      Case Rhino.Input.GetResult.Nothing
        Dim view As Rhino.Display.RhinoView = Instances.ActiveRhinoDoc.Views.ActiveView
        If view Is Nothing Then Return GH_GetterResult.cancel

        value = New GH_ModelView(view.MainViewport.Id, view.MainViewport.Name)
        Return GH_GetterResult.success

      Case Rhino.Input.GetResult.String
        Dim vname As String = go.StringResult()
        Dim vidx As Integer = Instances.ActiveRhinoDoc.NamedViews.FindByName(vname)
        If vidx < 0 Then Return GH_GetterResult.cancel

        Dim vinfo As Rhino.DocObjects.ViewInfo = Instances.ActiveRhinoDoc.NamedViews(vidx)
        If vinfo Is Nothing Then Return GH_GetterResult.cancel

        value = New GH_ModelView(vinfo)
        Return GH_GetterResult.success

      Case Else
        Return GH_GetterResult.cancel
    End Select

  End Function

  Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_ModelView)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

  Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    If Instances.ActiveRhinoDoc Is Nothing Then Return
    MyBase.Menu_AppendPromptOne(menu)
  End Sub
  ''' <summary>
  ''' The picker is built only when there are no input wires and a Rhino document is open.
  ''' </summary>
  Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    If SourceCount <= 0 Then
      If Instances.ActiveRhinoDoc IsNot Nothing Then

        Dim listbox As New ListBox
        listbox.BorderStyle = BorderStyle.FixedSingle
        listbox.Width = CInt(200.0F * GH_GraphicsUtil.UiScale)
        listbox.Height = CInt(100.0F * GH_GraphicsUtil.UiScale)
        listbox.SelectionMode = SelectionMode.MultiExtended
        ' Sorting is by the display text of the Title member, so the list order does not follow
        ' document order.
        listbox.Sorted = True
        listbox.DisplayMember = "Title"

        AddHandler listbox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged

        Dim combobox As ComboBox = New ComboBox
        combobox.DropDownStyle = ComboBoxStyle.DropDownList
        combobox.Width = CInt(200.0F * GH_GraphicsUtil.UiScale)
        ' The combo box keeps a reference to its list box in Tag so that
        ' ComboBox_SelectedIndexChanged can find which list to refill.
        combobox.Tag = listbox
        AddHandler combobox.SelectedIndexChanged, AddressOf Me.ComboBox_SelectedIndexChanged
        ' The item order fixes the source index used by RefreshList: 0 means named views, 1 model
        ' viewports and 2 page layouts.
        combobox.Items.Add("Named Views")
        combobox.Items.Add("Model Viewports")
        combobox.Items.Add("Page Layouts")
        combobox.SelectedIndex = 0
        GH_DocumentObject.Menu_AppendCustomItem(menu, combobox)


        GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)

        ' Fills the list with named views, matching the combo box's first entry.
        Me.RefreshList(listbox, 0)

      End If
    End If
  End Sub
  Private Sub RefreshList(ByVal listBox As ListBox, source As Integer)
    ' The selection handler is detached while the list is refilled. Otherwise the programmatic
    ' Clear and selection would overwrite the persistent data and expire the solution.
    RemoveHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    listBox.BeginUpdate()
    listBox.Items.Clear()

    Dim doc = Instances.ActiveRhinoDoc
    If doc IsNot Nothing Then

      Dim views = New List(Of GH_ModelView)
      ' Named views are keyed by NamedViewId. The other two sources are keyed by each view's main
      ' viewport Id, filtered by viewport type. Any other source index leaves the list empty.
      If source = 0 Then
        For Each namedView As Rhino.DocObjects.ViewInfo In doc.NamedViews
          views.Add(New GH_ModelView(namedView.NamedViewId))
        Next
      ElseIf source = 1 Then
        For Each namedView As Rhino.Display.RhinoView In doc.Views
          If namedView.MainViewport.ViewportType = Rhino.Display.ViewportType.StandardModelingViewport Then
            views.Add(New GH_ModelView(namedView.MainViewport.Id))
          End If
        Next
      ElseIf source = 2 Then
        For Each namedView As Rhino.Display.RhinoView In doc.Views
          If namedView.MainViewport.ViewportType = Rhino.Display.ViewportType.PageViewMainViewport Then
            views.Add(New GH_ModelView(namedView.MainViewport.Id))
          End If
        Next
      End If

      ' Each view is loaded from the document before it is listed. Because these are newly built
      ' objects, an entry is selected when any stored item has the same ReferenceID rather than
      ' being the same instance; Exit For stops at the first match.
      For Each view As IGH_GeometricGoo In views
        view.LoadGeometry()
        listBox.Items.Add(view)
        For Each Item As GH_ModelView In PersistentData.AllData(True)
          If Item.ReferenceID = view.ReferenceID Then
            listBox.SelectedItems.Add(view)
            Exit For
          End If
        Next
      Next

    End If
    listBox.EndUpdate()
    AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
  End Sub

  Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim comboBox As ComboBox = TryCast(sender, ComboBox)

    If comboBox IsNot Nothing Then
      ' Switching the source refills the list, but the persistent data changes only once the user
      ' selects something.
      Dim listbox As ListBox = CType(comboBox.Tag, ListBox)
      Me.RefreshList(listbox, comboBox.SelectedIndex)
    End If
  End Sub
  Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim listBox As ListBox = TryCast(sender, ListBox)

    If listBox IsNot Nothing Then
      ' The undo record comes before Clear so that undo can restore the previous set. The
      ' persistent data is then replaced in full by the current selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelView)())
      Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
      Me.ExpireSolution(True)
    End If
  End Sub
  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    'No management options!
  End Sub


  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' Places the parameter in the seventh tab section, as a dropdown item.
      Return GH_Exposure.septenary Or GH_Exposure.dropdown
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_ViewportFrame_24x24
    End Get
  End Property

  ''' <summary>
  ''' Builds the help page from a title, a description and three remarks, returned as formatted
  ''' HTML.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New GH_HtmlFormatter(Me) With {
      .Title = "Viewport parameter",
      .Description = "Represents a collection of camera frustums. Viewport parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
      .ContactURI = "https://forum.example/"
    }
    html.AddRemark("Viewport geometry is a 3D data type. Viewport primitives can have any orientation in world space.A Viewport is defined by a Plane and three numeric domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("Viewport parameters accept data in multiple formats. When confronted with other kind of geometrya suitable viewport will be created.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    Return html.HtmlFormat
  End Function
#End Region


#Region "IGH_PreviewObject Members"
  Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return m_hidden
    End Get
    Set(value As Boolean)
      m_hidden = value
    End Set
  End Property

  ''' <summary>
  ''' Preview is possible only while the volatile data holds at least one item; drawing and the
  ''' clipping box are handled by the base class preview helpers.
  ''' </summary>
  Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return Not VolatileData.IsEmpty
    End Get
  End Property

  Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Me.Preview_ComputeClippingBox()
    End Get
  End Property

  Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    Me.Preview_DrawMeshes(args)
  End Sub

  Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Me.Preview_DrawWires(args)
  End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
  Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      ' Reads m_data directly, so baking is allowed whenever that store is not empty.
      Return Not m_data.IsEmpty
    End Get
  End Property

  ''' <summary>
  ''' This overload bakes with no attributes by passing Nothing on to the full overload.
  ''' </summary>
  Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' The bake utility is tied to the Grasshopper document that owns this parameter. The Ids of
    ' the objects it bakes are added to obj_ids, and anything already in that list is kept.
    Dim bu As New GH_BakeUtility(OnPingDocument())
    bu.BakeObjects(m_data, att, doc)
    obj_ids.AddRange(bu.BakedIds)
  End Sub
#End Region

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{7069208C-C471-4B82-BAE6-E938F16DACB0}")
    End Get
  End Property

End Class
End Namespace
