' Holds references to block definitions in the active Rhino document and draws them in viewport
' previews through the base class's preview helpers. Values come either from typing a definition
' name at the Rhino command prompt or from a multi-select list in the context menu. The list shows
' the document's definitions and writes its whole selection into persistent data, expiring the
' solution each time.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Model.Params
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelInstanceDefinition
    Inherits GH_ModelContentParam(Of GH_ModelInstanceDefinition)
    Implements IGH_PreviewObject

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{988FBDFD-D3EB-4EAD-AB83-D0DB9F2A36D9}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_InstanceDefinition_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Block Definition", "Block Definition", "Contains a collection of model block definitions", "Params", "Blocks"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelInstanceDefinition
      Return TryCast(data, GH_ModelInstanceDefinition.Attributes)
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    ''' <summary>
    ''' Preview is offered only when there is volatile data to draw.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelInstanceDefinition) As GH_GetterResult
      Dim goString As New GetString()
      goString.SetCommandPrompt($"{TypeName} Name")
      goString.AcceptNothing(True)
      Dim result = goString.Get()
      If result = GetResult.String Then
        Dim strValue = goString.StringResult()
        ' A name that matches no definition cancels, as does empty or aborted input.
        Dim block = Instances.ActiveRhinoDoc.InstanceDefinitions.Find(strValue)
        If block Is Nothing Then Return GH_GetterResult.cancel
        value = New GH_ModelInstanceDefinition(block.Id)
        Return GH_GetterResult.success
      Else
        Return GH_GetterResult.cancel
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelInstanceDefinition)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The prompt needs an active document for its name lookup, so the item is omitted without one.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
      ' The list is offered only when nothing is connected and a document is open.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim listBox = New Windows.Forms.ListBox With {
          .BorderStyle = Windows.Forms.BorderStyle.FixedSingle,
          .Width = 250 * GH_GraphicsUtil.UiScale,
          .Height = 100 * GH_GraphicsUtil.UiScale,
          .SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended,
          .Sorted = True
        }
        ' Attached here and again at the end of RefreshList, which detaches it while it refills
        ' the list.
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)
        RefreshList(listBox)
      End If
    End Sub

    Private Sub RefreshList(listBox As Windows.Forms.ListBox)
      ' Detached during the refill so restoring the selection does not write back to persistent
      ' data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "FullName"
      listBox.Items.Clear()
      Dim doc = Instances.ActiveRhinoDoc
      For Each block In doc.InstanceDefinitions
        ' Deleted and referenced definitions, and names starting with *, are left out of the list.
        If block.IsDeleted OrElse block.IsReference OrElse block.Name(0) = "*"c Then Continue For
        Dim gh_block = New GH_ModelInstanceDefinition(block.Id)
        ' Content is pulled from the document before the item is listed.
        gh_block.PullContent(doc)
        listBox.Items.Add(gh_block)
      Next
      For Each item As GH_ModelInstanceDefinition In PersistentData.OfType(Of GH_ModelInstanceDefinition)
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        ' Every selected definition is stored, so clearing the selection empties the persistent
        ' data.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelInstanceDefinition)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Overridden empty so the menu gets no manage-collection item.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub
  End Class
End Namespace
