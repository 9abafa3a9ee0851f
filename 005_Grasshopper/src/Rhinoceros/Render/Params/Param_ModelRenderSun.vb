' Defines three Grasshopper parameters that hold Rhino model render content: suns, render textures
' and texture mappings. Each one inherits collection handling from ModelContentParam and converts
' incoming data through its content type's Cast function. The sun and mapping parameters also draw
' viewport previews through the base preview helpers. All three switch off the standard prompt and
' collection menus. The texture parameter instead offers a list box of the active document's
' textures, and choosing items there replaces its persistent data and recomputes the solution.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render.Params

  ''' <summary>
  ''' The same two GUIDs are registered for both inputs and outputs, and one more is registered for
  ''' outputs only.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{ebf48843-1ae3-43e0-bdd3-1ae99d723b73}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{ebf48843-1ae3-43e0-bdd3-1ae99d723b73}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{2a0a5db2-f3e4-4680-9f7a-87cabcc0b165}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{4F381629-ECE5-4012-BA3C-1906311E8B2E}")>
  Public NotInheritable Class Param_ModelRenderSun
    Inherits Grasshopper.Rhinoceros.Params.ModelContentParam(Of ModelRenderSun)
    Implements IGH_PreviewObject

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{821E2511-74E1-4DD9-A02C-1551C5CB97A4}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Sun_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Sun", "Sun", "Contains a collection of model suns", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderSun
      ' All conversion of wired or pasted data into suns is handed to ModelRenderSun.Cast.
      Return ModelRenderSun.Cast(data)
    End Function

#Region "Preview rendering"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' An empty parameter reports that it cannot preview, so the viewport skips it entirely.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Try
        ' An identity transform is pushed so the base wire drawing starts from an untransformed
        ' model space. The Finally block pops it even if drawing throws, which keeps the display's
        ' transform stack balanced.
        args.Display.PushModelTransform(Transform.Identity)
        Preview_DrawWires(args)
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
#End Region

#Region "UI"
    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderSun) As GH_GetterResult
      ' Returning cancel means the user can never pick a sun from the viewport, whether one value
      ' or many.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderSun)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' These empty overrides suppress the base class's set-one, set-multiple and manage-collection
    ''' menu items.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' A texture parameter whose only manual input is a document texture picker in the context menu.
  ''' </summary>
  Public NotInheritable Class Param_ModelRenderTexture
    Inherits Grasshopper.Rhinoceros.Params.ModelContentParam(Of ModelRenderTexture)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{CFFF3DF1-3887-40FF-9B25-CBC9C6413414}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the tertiary section of the toolbar as part of a dropdown group.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_RenderTexture_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Texture", "Texture", "Contains a collection of model environments", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderTexture
      Return ModelRenderTexture.Cast(data)
    End Function

    ''' <summary>
    ''' Walks the render content tree in this order: the content itself, then each following sibling
    ''' along with that sibling's descendants, then the content's own children. For example, if A
    ''' has a sibling B and B has a child D, calling it on A yields A, B, then D and D's siblings,
    ''' then A's subtree. Only RenderTexture nodes are yielded.
    ''' </summary>
    Friend Shared Iterator Function GetChildTextures(content As RenderContent) As IEnumerable(Of RenderTexture)
      If TypeOf content Is RenderTexture Then
        Yield DirectCast(content, RenderTexture)
      End If

      Dim sibling = content.NextSibling
      While sibling IsNot Nothing
        If TypeOf sibling Is RenderTexture Then
          Yield DirectCast(sibling, RenderTexture)
        End If
        If sibling.FirstChild IsNot Nothing Then
          For Each texture In GetChildTextures(sibling.FirstChild)
            Yield texture
          Next
        End If
        sibling = sibling.NextSibling
      End While

      ' Child recursion
      Dim child = content.FirstChild
      ' Child recursion uses the same routine, so every level is walked through its own sibling
      ' loop.
      If child IsNot Nothing Then
        For Each texture In GetChildTextures(child)
          Yield texture
        Next
      End If
    End Function

#Region "UI"
    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderTexture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderTexture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Do not expose a custom menu item if we have a direct source.
      If SourceCount > 0 Then
        Return Nothing
      End If

      ' Do not expose a custom menu item if we don't have an active document.
      Dim doc = Instances.ActiveRhinoDoc
      ' The list is filled from the active document, so without one there is nothing to show.
      If doc Is Nothing Then
        Return Nothing
      End If

      ' Set custom item
      Dim item = New ToolStripMenuItem(String.Format("Set {0}", "Textures"))
      ' Multi-extended selection allows choosing several textures at once. The width and height
      ' are scaled for high-DPI displays, and items are kept in the order they were gathered.
      Dim picker = New ListBox With {
        .DisplayMember = NameOf(ModelRenderTexture.DisplayName),
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      ' The handler is attached before RefreshList runs. RefreshList detaches it and reattaches it
      ' itself.
      AddHandler picker.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      Menu_AppendCustomItem(item.DropDown, picker, Nothing, True, CInt(150.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(picker)

      Return item
    End Function

    Private Sub RefreshList(list As ListBox)
      ' The handler is detached while the list is rebuilt and preselected. Otherwise each
      ' programmatic selection would fire the handler, which would clear and rewrite persistent
      ' data and expire the solution.
      RemoveHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      list.BeginUpdate()
      list.Items.Clear()
      ' Unset is always the first entry, so the user can pick an unset value explicitly.
      list.Items.Add(ModelRenderTexture.Unset)

      Dim doc = Instances.ActiveRhinoDoc
      ' Textures are gathered from material trees, environment trees and standalone textures, all
      ' walked with GetChildTextures.
      Dim document_textures = doc.RenderMaterials.SelectMany(Function(x) GetChildTextures(x)) _
        .Concat(doc.RenderEnvironments.SelectMany(Function(x) GetChildTextures(x))) _
        .Concat(doc.RenderTextures.SelectMany(Function(x) GetChildTextures(x)))

      For Each texture In document_textures
        ' Textures hidden by auto-delete and reference textures are left out of the picker.
        If texture.IsHiddenByAutoDelete Then
          Continue For
        End If

        If texture.IsReference() Then
          Continue For
        End If

        ' A ModelRenderTexture is built from the texture Id and then filled in from the document,
        ' so it has a DisplayName to show in the list.
        Dim reference = New ModelRenderTexture(texture.Id)
        reference.PullReference(doc)

        list.Items.Add(reference)
      Next

      ' Items matching the parameter's current content, as returned by the base SelectedContent,
      ' are highlighted again after the rebuild.
      For Each texture In SelectedContent(list.Items.OfType(Of ModelRenderTexture)())
        list.SelectedItems.Add(texture)
      Next

      list.EndUpdate()
      AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim box = TryCast(sender, ListBox)
      If box Is Nothing Then
        Return
      End If

      ' The undo record is created before persistent data changes, so the edit can be reverted.
      RecordPersistentDataEvent($"Set: {NickName}")

      ' The whole collection is replaced by the current selection. Clearing the selection leaves
      ' the parameter empty.
      PersistentData.Clear()
      PersistentData.AppendRange(box.SelectedItems.OfType(Of ModelRenderTexture)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' After notifying listeners of the change, the reference table is cleared and the solution
      ' is expired. This makes downstream components recompute with the new textures.
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' A texture mapping parameter that mirrors the sun parameter: it casts through
  ''' ModelTextureMapping.Cast, is hidden from the toolbar, previews only when it holds data, and
  ''' has no prompts.
  ''' </summary>
  Public NotInheritable Class Param_ModelTextureMapping
    Inherits Grasshopper.Rhinoceros.Params.ModelContentParam(Of ModelTextureMapping)
    Implements IGH_PreviewObject

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{812744ab-b2aa-4a10-b9b2-afbe362419ef}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelTextureMapping_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Texture Mapping", "Mapping", "Contains a collection of model texture mappings", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelTextureMapping
      Return ModelTextureMapping.Cast(data)
    End Function

#Region "Preview rendering"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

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
      Try
        ' As with the sun parameter, the identity transform is always popped in the Finally block,
        ' even if drawing throws.
        args.Display.PushModelTransform(Transform.Identity)
        Preview_DrawWires(args)
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
#End Region

#Region "UI"
    Protected Overrides Function Prompt_Singular(ByRef value As ModelTextureMapping) As GH_GetterResult
      ' Mappings cannot be picked interactively, so both prompts cancel immediately.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelTextureMapping)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
#End Region
  End Class

End Namespace
