' Holds model layers as parameter data and lets the user set them either by typing a layer path or
' by selecting layers in a menu list. A typed path is looked up among the active document's layers
' and stored as a layer id, while plural prompting always cancels. The menu list is filled from
' the active document and reselects layers already in persistent data. Every selection change
' replaces persistent data and expires the solution.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports Rhino

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelLayer : Inherits GH_ModelContentParam(Of GH_ModelLayer)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Layer", "Layer", "Contains a collection of model layers", "Params", "Layers"))
    End Sub

#Region " Component Properties "
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1C0601B4-7B16-4712-B764-18751BE7298A}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLayer_24x24
      End Get
    End Property
#End Region

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelLayer
      Return TryCast(data, GH_ModelLayer.Attributes)
    End Function

#Region " IO "
#End Region

#Region " Prompting "
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLayer) As GH_GetterResult

      Dim gs As New Rhino.Input.Custom.GetString()
      ' The current layer's full path is offered as the default answer.
      gs.SetDefaultString(Grasshopper.Instances.ActiveRhinoDoc.Layers.CurrentLayer.FullPath)
      gs.SetCommandPrompt(String.Format("{0} Name", Me.TypeName))
      gs.AcceptNothing(True)

      Dim rc As Rhino.Input.GetResult = gs.Get()

      If rc = Rhino.Input.GetResult.String Then
        Dim path As String = gs.StringResult()
        ' FindByFullPath is given -1 as its not-found value, so any negative index means no layer
        ' has that path.
        Dim find_index As Integer = Instances.ActiveRhinoDoc.Layers.FindByFullPath(path, -1)
        If find_index < 0 Then Return GH_GetterResult.cancel

        Dim layer As DocObjects.Layer = Instances.ActiveRhinoDoc.Layers.Item(find_index)
        If layer Is Nothing Then Return GH_GetterResult.cancel


        ' Only the layer id is stored in the new value.
        value = New GH_ModelLayer(layer.Id)
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLayer)) As GH_GetterResult
      ' Always cancels; several layers can instead be picked in the menu list built below.
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region " UI methods "
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      If (Grasshopper.Instances.ActiveRhinoDoc Is Nothing) Then Return

      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' The list is offered only when no wires feed the parameter and a document is open, since
      ' filling the list reads the active document.
      If (SourceCount <> 0) OrElse (Grasshopper.Instances.ActiveRhinoDoc Is Nothing) Then Return

      Dim lb As New ListBox()
      With lb
        .BorderStyle = BorderStyle.FixedSingle
        .Width = CInt((250 * GUI.GH_GraphicsUtil.UiScale))
        .Height = CInt((100 * GUI.GH_GraphicsUtil.UiScale))
        .SelectionMode = SelectionMode.MultiExtended
        .Sorted = True
      End With
      AddHandler lb.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, lb)

      RefreshList(lb)
    End Sub

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached while the list is filled and reselected, so selecting items from
      ' code does not rewrite persistent data or expire the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.DisplayMember = "FullName"
      listBox.Items.Clear()

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      For Each layer As DocObjects.Layer In doc.Layers
        ' Deleted and reference layers are left out of the list.
        If layer.IsDeleted Then Continue For
        If layer.IsReference Then Continue For
        Dim gh_layer As New GH_ModelLayer(layer.Id)
        ' Each layer pulls its content from the document before it is listed.
        gh_layer.PullContent(doc)
        listBox.Items.Add(gh_layer)
      Next

      ' Layers already stored are reselected, so the list opens showing the current value.
      For Each obj As GH_ModelLayer In Me.PersistentData.OfType(Of GH_ModelLayer)()
        listBox.SelectedItems.Add(obj)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then

        ' Records an undo entry before the data changes.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))

        ' Replaces rather than merges: the stored layers become exactly the current selection,
        ' which may be empty.
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelLayer)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty override, so no collection-management items are added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
#End Region

  End Class
End Namespace
