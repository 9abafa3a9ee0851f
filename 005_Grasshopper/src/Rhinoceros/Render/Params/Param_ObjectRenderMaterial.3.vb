' Provides a hidden Grasshopper parameter for the material source of an object. Its value is
' either one of two fixed choices, by layer or by parent, or a specific render material of the
' active Rhino document, all held as GH_ObjectRenderMaterial. A single value comes from a command
' prompt that keeps asking until it gets a valid option or an existing material name. Several
' values come from a context-menu list that puts the two fixed choices first and then the
' document's render materials ordered by name. Changing the list selection replaces the persistent
' data, records undo and expires the solution.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render.Params

  Public Class Param_ObjectRenderMaterial
    Inherits GH_PersistentParam(Of GH_ObjectRenderMaterial)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C17F7249-7F62-477D-B66D-FB79EF67EAE0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Material", "Object Material", "Contains a collection of object materials", "Params", "Objects"))
    End Sub

    ''' <summary>
    ''' Only GH_ObjectRenderMaterial.Attributes instances are cast here, and any other data produces
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectRenderMaterial
      Return TryCast(data, GH_ObjectRenderMaterial.Attributes)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectRenderMaterial) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      ' The loop repeats when a typed name matches no render material or an option index matches
      ' neither option. It ends only on success or on any non-option, non-string result, which
      ' cancels.
      Do
        Dim gs As New GetString()
        gs.SetCommandPrompt($"{TypeName} Name")
        Dim optionByLayer As Integer = gs.AddOption("ByLayer")
        Dim optionByParent As Integer = gs.AddOption("ByParent")

        Select Case gs.Get()
          Case GetResult.Option
            Dim optionIndex As Integer = gs.OptionIndex()
            If optionIndex = optionByLayer Then
              ' The ObjectMaterialSource value is converted into a GH_ObjectRenderMaterial, so the
              ' parameter can hold a source mode as well as a specific material.
              value = CType(ObjectMaterialSource.MaterialFromLayer, GH_ObjectRenderMaterial)
              Return GH_GetterResult.success
            ElseIf optionIndex = optionByParent Then
              value = CType(ObjectMaterialSource.MaterialFromParent, GH_ObjectRenderMaterial)
              Return GH_GetterResult.success
            End If

          Case GetResult.String
            ' Takes the first render material whose name equals the reply and stores it by Id as a
            ' GH_ModelRenderMaterial. If several materials share the name, the first one listed is
            ' used.
            Dim mat As RenderMaterial = doc.RenderMaterials.FirstOrDefault(Function(x) x.Name = gs.StringResult())
            If mat IsNot Nothing Then
              value = New GH_ModelRenderMaterial(mat.Id)
              Return GH_GetterResult.success
            End If
            RhinoApp.WriteLine($"{TypeName} '{gs.StringResult()}' is not present on active Rhino document.")

          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Returning False means the collection-manager prompt makes no change.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ObjectRenderMaterial)) As Boolean
      Return False
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' As with the single prompt, the list needs an open Rhino document, and it is offered only
      ' when the parameter has no sources.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim listBox As New ListBox()
      listBox.DisplayMember = "DisplayName"
      listBox.BorderStyle = BorderStyle.FixedSingle
      listBox.Width = CInt(GH_GraphicsUtil.UiScale * 200)
      listBox.Height = CInt(GH_GraphicsUtil.UiScale * 100)
      listBox.SelectionMode = SelectionMode.MultiExtended
      ' Sorting stays off so the inserted order is kept, with the two fixed choices first and then
      ' the materials in name order.
      listBox.Sorted = False
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)

      RefreshList(listBox)
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      ' The handler is detached while filling and preselecting. Otherwise each SelectedItems.Add
      ' would overwrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      listBox.Items.Add(CType(ObjectMaterialSource.MaterialFromLayer, GH_ObjectRenderMaterial))
      listBox.Items.Add(CType(ObjectMaterialSource.MaterialFromParent, GH_ObjectRenderMaterial))

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      ' Unlike the model-material list, this list does not filter out hidden or reference
      ' materials. Each entry wraps only the material Id.
      For Each value In doc.RenderMaterials.OrderBy(Function(x) x.Name)
        listBox.Items.Add(CType(New GH_ModelRenderMaterial(value.Id), GH_ObjectRenderMaterial))
      Next

      ' Reselects stored values. This relies on each one matching an entry created in this pass.
      For Each item As GH_ObjectRenderMaterial In PersistentData.OfType(Of GH_ObjectRenderMaterial)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox_rhc As ListBox = TryCast(sender, ListBox)
      If listBox_rhc Is Nothing Then
        Return
      End If

      ' The undo record comes before Clear, so undo brings back the old set. The event and
      ' ExpireSolution below then propagate the new selection.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox_rhc.SelectedItems.OfType(Of GH_ObjectRenderMaterial)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Empty override, so no manage-collection item is added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
  End Class

End Namespace
