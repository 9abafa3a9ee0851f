' Grasshopper parameter for model render materials, set either by naming a material on the Rhino
' command line or by picking from a context-menu list. Prompt_Singular loops until it finds a
' material by name, the user picks the Default option, or the input ends. The menu list is built
' only while the parameter has no sources and a Rhino document is active. RefreshList fills it
' with the Default material followed by the document's materials sorted by name, and re-selects
' the current content. Selection changes replace the persistent data and expire the solution.
' Plural prompting cancels, and the standard prompt and collection-management menu items are
' suppressed.
#Region " Imports "

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Rhinoceros.GUI
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Imports Rhino
Imports Rhino.Input.Custom
Imports Rhino.Render

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

#End Region

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{722DD73F-2B6A-494E-B361-1118BF63B9E2}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{A3688F05-3107-473D-99CB-E77C75A54F73}")>
  Public NotInheritable Class Param_ModelRenderMaterial
    Inherits ModelContentParam(Of ModelRenderMaterial)

#Region " Properties "

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Saved documents find this parameter by this GUID, so it must stay constant.
        Return New Guid("{0B0088B7-9572-4E07-8F79-BFF2DEE3978A}")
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
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

#End Region

#Region " Construction "

    ''' <inheritdoc/>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Material", "Material", "Contains a collection of model materials", "Params", "Rhino"))
    End Sub

#End Region

#Region " Target "

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ModelRenderMaterial
      Return ModelRenderMaterial.Cast(data)
    End Function

#End Region

#Region " Prompts "

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderMaterial) As GH_GetterResult
      ' With no active document there is nothing to search, so prompting cancels at once.
      Dim document = Instances.ActiveRhinoDoc
      If (document Is Nothing) Then Return GH_GetterResult.cancel
      While (True)
        Dim get_string = New GetString()
        ' A negative index means no current material, so the suggested name falls back to
        ' "Default". Otherwise it uses the current material's name.
        Dim index = document.Materials.CurrentMaterialIndex
        If (index < 0) Then
          get_string.SetDefaultString("Default")
        Else
          get_string.SetDefaultString(document.Materials(index).Name)
        End If
        get_string.AcceptNothing(True)
        Dim optionDefault = get_string.AddOption("Default")
        get_string.SetCommandPrompt($"{TypeName} Name")
        get_string.AcceptNothing(True)
        Select Case (get_string.Get())
          Case Input.GetResult.Option
            ' Any option other than Default restarts the loop with a fresh prompt.
            If get_string.OptionIndex() <> optionDefault Then Continue While
            value = ModelRenderMaterial.Default
            Return GH_GetterResult.success
          Case Input.GetResult.String
            Dim text = get_string.StringResult()
            ' A name that matches no render material prints a message and falls out of the Select,
            ' so the While asks again instead of failing.
            Dim material = ModelRenderContent.FindByName(Of RenderMaterial)(document.RenderMaterials, text)
            If (material IsNot Nothing) Then
              value = New ModelRenderMaterial(material.Id)
              Return GH_GetterResult.success
            End If
            RhinoApp.WriteLine($"{TypeName} '{get_string.StringResult()}' is not present on active Rhino document.")
          ' Any other result, including cancel or empty input, ends the loop and returns cancel.
          Case Else
            Exit While
        End Select
      End While
      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderMaterial)) As GH_GetterResult
      ' Multiple materials can only be set through the menu list, so plural prompting always
      ' cancels.
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region " Menu "

    ''' <inheritdoc/>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Wired inputs would override persistent data, and the list needs a document to read
      ' materials from. The 150 size is scaled for the UI, e.g. a scale of 2 gives 300 pixels.
      If (SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing) Then
        Dim menu = New ToolStripMenuItem(String.Format("Set {0}", "Materials")), list = New ListBox()
        list.DisplayMember = NameOf(ModelRenderMaterial.DisplayName)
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
      ' Detaching the handler keeps the programmatic clearing and re-selection from rewriting
      ' persistent data or expiring the solution. The handler is re-attached after EndUpdate.
      RemoveHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      list.BeginUpdate()
      list.Items.Clear()
      ' The Default material is always the first choice, ahead of the sorted document materials.
      list.Items.Add(ModelRenderMaterial.Default)
      Dim document = Instances.ActiveRhinoDoc
      For Each material In document.RenderMaterials.OrderBy(Function(x) x.Name)
        ' Auto-delete and referenced materials are not offered.
        If (material.IsHiddenByAutoDelete OrElse material.IsReference()) Then Continue For
        Dim referenced = New ModelRenderMaterial(material.Id)
        ' Pulling from the document fills the display data the list shows through DisplayName.
        referenced.PullReference(document)
        list.Items.Add(referenced)
      Next
      ' Re-selects items matching the parameter's current content so reopening the menu shows the
      ' existing choice.
      For Each item In SelectedContent(list.Items.OfType(Of ModelRenderMaterial)())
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
      ' Records undo before replacing the data with the full selection, possibly empty. It then
      ' notifies listeners, clears the document reference table, and expires the solution so
      ' downstream components recompute.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(list.SelectedItems.OfType(Of ModelRenderMaterial))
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
