' Provides a hidden Grasshopper parameter that holds references to materials of the active Rhino
' document, as GH_ModelRenderMaterial values. A single value can be picked by typing a material
' name at a command prompt. Several values can be picked from a multi-select list that the context
' menu offers only when the parameter has no sources. Choosing items in the list replaces the
' persistent data, records an undo event and expires the solution. The plural prompt and the
' manage-collection menu entry do nothing.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render.Params

  Public Class Param_ModelRenderMaterial
    Inherits GH_ModelContentParam(Of GH_ModelRenderMaterial)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{0B0088B7-9572-4E07-8F79-BFF2DEE3978A}")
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
      MyBase.New(New GH_InstanceDescription("Model Material", "Material", "Contains a collection of model materials", "Params", "Materials"))
    End Sub

    ''' <summary>
    ''' Only GH_ModelRenderMaterial.Attributes instances are cast here, and any other data produces
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelRenderMaterial
      Return TryCast(data, GH_ModelRenderMaterial.Attributes)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelRenderMaterial) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      ' The default answer is the name of the document's current material, when there is one.
      Dim gs As New GetString()
      Dim material As Material = Instances.ActiveRhinoDoc.Materials(doc.Materials.CurrentMaterialIndex)
      If material IsNot Nothing Then gs.SetDefaultString(material.Name)
      gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
      gs.AcceptNothing(True)

      Select Case (gs.Get())
        Case GetResult.String
          Dim value_name As String = gs.StringResult()
          ' The reply is looked up by name in the material table. When no material comes back the
          ' prompt cancels, and otherwise only the material's Id is stored.
          Dim value_index As Integer = doc.Materials.Find(value_name, True)
          Dim item = doc.Materials(value_index)
          If item Is Nothing Then Return GH_GetterResult.cancel

          value = New GH_ModelRenderMaterial(item.Id)
          Return GH_GetterResult.success

        ' Any result other than a typed string, including an empty reply, cancels.
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The list appears only for a parameter without wired sources and while a Rhino document is
      ' open, since RefreshList reads that document.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim listBox As New ListBox()
      listBox.BorderStyle = BorderStyle.FixedSingle
      ' The size scales with the UI, so the list is 250 by 100 pixels at a scale of 1.
      listBox.Width = CInt(GH_GraphicsUtil.UiScale * 250)
      listBox.Height = CInt(GH_GraphicsUtil.UiScale * 100)
      listBox.SelectionMode = SelectionMode.MultiExtended
      listBox.Sorted = True
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)

      RefreshList(listBox)
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      ' The handler is detached while the list is filled and preselected. Otherwise every
      ' SelectedItems.Add would fire ListBox_SelectedIndexChanged and rewrite the persistent data
      ' in the middle of the refresh.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.DisplayMember = "FullName"
      listBox.Items.Clear()

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      For Each value In doc.RenderMaterials
        ' Materials hidden by auto-delete and reference materials are not offered.
        If value.IsHiddenByAutoDelete OrElse value.IsReference() Then Continue For
        Dim attributes As New GH_ModelRenderMaterial.Attributes() With {
          .Id = value.Id,
          .FullName = value.Name,
          .RenderMaterial = value
        }
        Dim item As IGH_ModelContent = attributes.ToGoo()
        listBox.Items.Add(item)
      Next

      ' Reselects the items already stored. This relies on the ListBox finding each stored value
      ' among the newly created items.
      For Each item As GH_ModelRenderMaterial In PersistentData.OfType(Of GH_ModelRenderMaterial)()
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

      ' The undo record is taken before Clear, so undo restores the previous selection.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox_rhc.SelectedItems.OfType(Of GH_ModelRenderMaterial)())

      ' Notifies listeners of the data change, then expires the solution so downstream objects
      ' recompute with the new selection.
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
