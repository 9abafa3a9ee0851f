' Provides a Grasshopper parameter holding references to Rhino page layouts, each identified by
' its main viewport Id. Values can be set by typing a layout name in Rhino, or through a
' multi-select list of the active document's page views in the context menu. Choosing items in the
' list replaces all persistent data with the selection and expires the solution. Both menu paths
' appear only when an active Rhino document exists, and the list appears only when the parameter
' has no sources.
#Region "Using statements"

Imports System
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

#End Region

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_PageLayout
    Inherits Rhinoceros.Params.GH_ModelContentParam(Of GH_PageLayout)

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Pages_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New System.Guid("{4E007C9E-6521-4819-B16F-BDD3E768E003}")
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Page Layout", "Layout", "Contains a collection of rhino layouts", "Params", "Geometry"))
    End Sub

#Region "Shared Setup & Reconstruction"

#End Region

#Region "Casting"
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_PageLayout
      ' Only GH_PageLayout.Attributes values are accepted, and they reach the goo type through its
      ' conversion from attributes; anything else gives Nothing.
      Return TryCast(data, GH_PageLayout.Attributes)
    End Function
#End Region

#Region "Attribute Construction"
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      ' The set-one item is added only with an active document, since Prompt_Singular reads the
      ' active document's views.
      If Instances.ActiveRhinoDoc IsNot Nothing Then MyBase.Menu_AppendPromptOne(menu)
    End Sub
#End Region

#Region "Prompt Construction"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_PageLayout) As GH_GetterResult

      'Prompt for layout name
      Dim gs1 As New GetString()
      ' When the active view is a page layout, its name is offered as the default and an empty
      ' answer is accepted.
      If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = ViewportType.PageViewMainViewport Then

        gs1.SetDefaultString(Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.Name)
        gs1.AcceptNothing(True)
      End If
      gs1.SetCommandPrompt(String.Format("{0} Name", TypeName))
      If gs1.Get() <> GetResult.String Then Return GH_GetterResult.cancel

      'Find named layout
      Dim layoutName As String = gs1.StringResult()
      ' The first page view whose main viewport name equals the typed text is chosen; no match
      ' cancels.
      Dim rhLayout = Instances.ActiveRhinoDoc.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = layoutName)
      If rhLayout Is Nothing Then Return GH_GetterResult.cancel

      'Generate GH_PageLayout
      value = New GH_PageLayout(rhLayout.MainViewport.Id)
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_PageLayout)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' The list appears only when nothing is wired in, since wired data would override the
      ' selection anyway.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim lb As New ListBox
        lb.BorderStyle = BorderStyle.FixedSingle
        ' Sizes follow the UI scale; at a scale of 1.5 the list is 300 by 150 pixels.
        lb.Width = CInt(200.0F * GH_GraphicsUtil.UiScale)
        lb.Height = CInt(100.0F * GH_GraphicsUtil.UiScale)
        lb.SelectionMode = SelectionMode.MultiExtended
        lb.Sorted = True

        AddHandler lb.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu, lb)
        RefreshList(lb)
      End If
    End Sub
    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached while the list is rebuilt, because clearing and preselecting would
      ' otherwise fire ListBox_SelectedIndexChanged and overwrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.DisplayMember = "FullName"
      listBox.Items.Clear()
      Dim doc = Instances.ActiveRhinoDoc
      For Each pageView In doc.Views.GetPageViews()
        Dim gLayout As New GH_PageLayout(pageView.MainViewport.Id)
        ' Pulling the content fills FullName, which the list shows through DisplayMember.
        gLayout.PullContent(doc)
        listBox.Items.Add(gLayout)
      Next

      ' Items already in persistent data are selected so the list opens showing the current
      ' choice.
      For Each item In PersistentData.OfType(Of GH_PageLayout)
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        ' The undo record is taken before clearing, so undo restores the previous selection; the
        ' whole data set is then replaced by the selected layouts and a new solution is started.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_PageLayout))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      'Never add the base component, stops the list from being reset!
    End Sub
#End Region
  End Class
End Namespace
