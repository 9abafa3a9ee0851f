' Grasshopper parameter for model render environments, whose only interactive way to set
' persistent data is a list box in the context menu. Menu_CustomMultiValueItem builds that list
' only while the parameter has no sources and a Rhino document is active. RefreshList fills the
' list with Unset followed by the document's environments sorted by name, then re-selects what the
' parameter already holds. Changing the selection replaces the persistent data and expires the
' solution. Both prompts cancel, and the standard prompt and collection-management menu items are
' suppressed by empty overrides.
#Region " Imports "

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.GUI
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Imports Rhino
Imports Rhino.Render

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

#End Region

Namespace Grasshopper.Rhinoceros.Render.Params
  ''' <summary>
  ''' Represents a Rhino environments parameter
  ''' </summary>
  Public NotInheritable Class Param_ModelRenderEnvironment
    Inherits ModelContentParam(Of ModelRenderEnvironment)

#Region " Properties "

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Saved documents find this parameter by this GUID, so it must stay constant.
        Return New Guid("{F0DE0CC5-4178-4F6D-B804-CC1C4C8C8F1A}")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_RenderEnvironment_24x24
      End Get
    End Property

#End Region

#Region " Construction "

    ''' <inheritdoc/>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Environment", "Environment", "Contains a collection of model environments", "Params", "Rhino"))
    End Sub

#End Region

#Region " Target "

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ModelRenderEnvironment
      Return ModelRenderEnvironment.Cast(data)
    End Function

#End Region

#Region " Prompts "

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderEnvironment) As GH_GetterResult
      ' Returning cancel means no command-line picking exists for environments.
      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderEnvironment)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region " Menu "

    ''' <inheritdoc/>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Wired inputs would override persistent data, and the list needs a document to read
      ' environments from, so the item is omitted otherwise. The 150 size is scaled for the UI,
      ' e.g. a scale of 1.5 gives 225 pixels.
      If (SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing) Then
        Dim menu = New ToolStripMenuItem(String.Format("Set {0}", "Environments")), list = New ListBox()
        list.DisplayMember = NameOf(ModelRenderEnvironment.DisplayName)
        list.BorderStyle = BorderStyle.FixedSingle
        list.Width = CInt(150 * GH_GraphicsUtil.UiScale)
        list.Height = CInt(150 * GH_GraphicsUtil.UiScale)
        list.SelectionMode = SelectionMode.MultiExtended
        list.Sorted = False
        AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu.DropDown, list, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(list)
        Return menu
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Refreshes a list box.
    ''' </summary>
    ''' <param name="list">The source list.</param>
    Private Sub RefreshList(list As ListBox)
      ' Detaching the handler keeps the clearing and re-selection below from rewriting persistent
      ' data and expiring the solution. The handler is re-attached at the end.
      RemoveHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      list.BeginUpdate()
      list.Items.Clear()
      list.Items.Add(ModelRenderEnvironment.Unset)
      Dim document = Instances.ActiveRhinoDoc
      For Each environment In document.RenderEnvironments.OrderBy(Function(x) x.Name)
        ' Auto-delete and referenced environments are left out of the choices.
        If (environment.IsHiddenByAutoDelete OrElse environment.IsReference()) Then Continue For
        Dim referenced = New ModelRenderEnvironment(environment.Id)
        ' Pulling from the document fills the display data shown through DisplayName.
        referenced.PullReference(document)
        list.Items.Add(referenced)
      Next
      ' Restores the selection from the parameter's current content so the list reflects existing
      ' data.
      For Each item In SelectedContent(list.Items.OfType(Of ModelRenderEnvironment)())
        list.SelectedItems.Add(item)
      Next
      list.EndUpdate()
      AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' List box selection has changed handler.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The instance containing the event data.</param>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim list = TryCast(sender, ListBox)
      If (list Is Nothing) Then Return
      ' Records undo first, then replaces the data with the whole current selection. An empty
      ' selection leaves the persistent data empty. After that it notifies listeners, clears the
      ' document's reference table, and finally re-solves.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(list.SelectedItems.OfType(Of ModelRenderEnvironment))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub
    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub
    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

End Namespace
