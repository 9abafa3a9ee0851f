' Defines a persistent Grasshopper parameter for object render-material values. A value is either
' one of three fixed choices (by layer, by parent, default) or a render material in the active
' Rhino document. Values come from a command-line prompt that accepts an option or a material
' name, or from a multi-select list in the context menu. A change to the list selection replaces
' the persistent data and expires the solution. Both paths need an active Rhino document and do
' nothing without one.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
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
        ' The parameter appears in the eighth panel section, grouped under a dropdown.
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Material", "Object Material", "Contains a collection of object materials", "Rhino", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectRenderMaterial
      Return GH_ObjectRenderMaterial.PreferredCast(data)
    End Function


    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectRenderMaterial) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      ' Without an active document there are no material names to look up, so the prompt is
      ' cancelled.
      If doc Is Nothing Then Return GH_GetterResult.cancel

      ' The loop ends when an option is picked, a name resolves to a material, or the getter
      ' returns anything else, such as a cancel. An unknown name prints a message and the user is
      ' prompted again.
      While True
        Dim nameGetter As New GetString()
        nameGetter.SetCommandPrompt(String.Format("{0} Name", TypeName))
        Dim option__1 As Integer = nameGetter.AddOption("ByLayer")
        Dim option__2 As Integer = nameGetter.AddOption("ByParent")
        Dim option__3 As Integer = nameGetter.AddOption("Default")

        Select Case nameGetter.Get()

          Case GetResult.Option

            Select Case nameGetter.OptionIndex()

              Case option__1

                value = GH_ObjectRenderMaterial.Value.ByLayer
                Return GH_GetterResult.success

              Case option__2

                value = GH_ObjectRenderMaterial.Value.ByParent
                Return GH_GetterResult.success

              Case option__3

                value = GH_ObjectRenderMaterial.Value.[Default]
                Return GH_GetterResult.success
            End Select

          Case GetResult.[String]
            Dim spec As String = nameGetter.StringResult()
            ' The first material whose name equals the typed text exactly is taken, and the value
            ' refers to it by document and id, not by name.
            Dim renderMaterial As RenderMaterial = doc.RenderMaterials.FirstOrDefault(Function(x As RenderMaterial) x.Name = spec)

            If renderMaterial IsNot Nothing Then
              value = New GH_ObjectRenderMaterial(New GH_ModelRenderMaterial(doc, renderMaterial.Id))
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine(String.Format("{0} '{1}' is not present on active Rhino document.", TypeName, nameGetter.StringResult()))

          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectRenderMaterial)) As GH_GetterResult
      ' Picking several values from the command line isn't offered; the menu list handles multiple
      ' values.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when the parameter has no sources and a document is open to list
      ' materials from.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim toolStripMenuItem As New ToolStripMenuItem(String.Format("Set {0}", "Materials"))
      Dim listBox As New ListBox() With { _
       .DisplayMember = "DisplayName", _
       .BorderStyle = BorderStyle.FixedSingle, _
       .Width = CInt(150.0F * GH_GraphicsUtil.UiScale), _
       .Height = CInt(150.0F * GH_GraphicsUtil.UiScale), _
       .SelectionMode = SelectionMode.MultiExtended, _
       .Sorted = False}
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(toolStripMenuItem.DropDown, listBox, Nothing, True, CInt(150.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return toolStripMenuItem
    End Function

    Private Sub RefreshList(listBox As ListBox)
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return
      ' The handler is detached while the list is filled and selected, so restoring the current
      ' selection doesn't fire ListBox_SelectedIndexChanged and rewrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      listBox.Items.Add(GH_ObjectRenderMaterial.Value.ByLayer)
      listBox.Items.Add(GH_ObjectRenderMaterial.Value.ByParent)
      listBox.Items.Add(GH_ObjectRenderMaterial.Value.[Default])

      For Each renderMaterial As RenderMaterial In doc.RenderMaterials.OrderBy(Function(x) x.Name)
        ' Materials hidden by auto-delete and referenced materials are left out. Each kept
        ' material is pulled from the document before it is wrapped and listed.
        If Not renderMaterial.IsHiddenByAutoDelete AndAlso Not renderMaterial.IsReference Then
          Dim material As GH_ModelRenderMaterial = New GH_ModelRenderMaterial(doc, renderMaterial.Id)
          material.PullContent()
          listBox.Items.Add(New GH_ObjectRenderMaterial(material))
        End If
      Next
      ' Current persistent values are selected by matching them against the list items, so the
      ' menu opens showing the existing data.
      For Each libValue As GH_ObjectRenderMaterial In PersistentData.OfType(Of GH_ObjectRenderMaterial)()
        listBox.SelectedItems.Add(libValue)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      ' Undo is recorded before the data is cleared, so it captures the previous values. The whole
      ' selection then replaces them, and an empty selection leaves the parameter with no
      ' persistent data.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ObjectRenderMaterial)())
      ' Listeners are notified and the solution is expired, so downstream objects recompute with
      ' the new values.
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' These overrides are empty, so nothing is appended to the menu for these entries.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
