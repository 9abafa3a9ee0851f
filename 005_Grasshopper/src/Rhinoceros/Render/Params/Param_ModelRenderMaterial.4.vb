' A hidden Grasshopper parameter that holds references to render materials in the active Rhino
' document. Prompt_Singular asks for a material name on the Rhino command line and loops until it
' gets a match, the Default option or a cancel. When nothing is wired in,
' Menu_CustomMultiValueItem adds a multi-select list box to the menu. RefreshList fills that list
' and reselects the stored items, and each change of selection replaces the persistent data and
' expires the solution. The plural prompt and the standard prompt and collection menu items are
' disabled.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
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

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelRenderMaterial
      Return GH_ModelRenderMaterial.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelRenderMaterial) As GH_GetterResult
      ' Without an active document there is nothing to look up, so the prompt cancels at once.
      Dim doc = Instances.ActiveRhinoDoc

      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      ' A name that matches no material prints a message and loops, prompting again.
      While True
        Dim name = New GetString()
        Dim index = doc.Materials.CurrentMaterialIndex

        ' A negative current index means no current material, so the suggested name becomes
        ' "Default".
        If index < 0 Then
          name.SetDefaultString("Default")
        Else
          name.SetDefaultString(doc.Materials(index).Name)
        End If

        name.AcceptNothing(True)

        Dim option_def = name.AddOption("Default")
        name.SetCommandPrompt($"{TypeName} Name")
        name.AcceptNothing(True)

        ' An option other than Default leaves the Select and repeats the loop. Any result other
        ' than Option or String cancels.
        Select Case name.Get()
          Case GetResult.Option
            If name.OptionIndex() = option_def Then
              value = GH_ModelRenderMaterial.Default
              Return GH_GetterResult.success
            End If
          Case GetResult.String
            ' Matching is an exact, case-sensitive name comparison. If several materials share a
            ' name, the first one found wins.
            Dim m = doc.RenderMaterials.FirstOrDefault(Function(x) x.Name = name.StringResult())

            If Not m Is Nothing Then
              value = New GH_ModelRenderMaterial(doc, m.Id)
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine($"{TypeName} '{name.StringResult()}' is not present on active Rhino document.")
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Add materials picker:
      If SourceCount = 0 AndAlso Not Instances.ActiveRhinoDoc Is Nothing Then
        Dim item = New ToolStripMenuItem($"Set {"Materials"}")
        Dim ctrl = New ListBox() With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(150 * GH_GraphicsUtil.UiScale),
          .Height = CInt(150 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }

        AddHandler ctrl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        ' The width is scaled by the UI factor, as the list box size is.
        Menu_AppendCustomItem(item.DropDown, ctrl, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(ctrl)

        Return item
      Else
        Return Nothing
      End If
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached while filling and reselecting. Otherwise each programmatic
      ' selection would overwrite the persistent data, record an undo and expire the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()

      ' Default Material:
      listBox.Items.Add(GH_ModelRenderMaterial.Default)

      ' Repopulate list:
      Dim doc = Instances.ActiveRhinoDoc

      ' The document is fetched again here, and this relies on the caller having checked that one
      ' is active.
      For Each material In doc.RenderMaterials
        ' Materials hidden for auto-delete and reference materials are left out of the list.
        If material.IsHiddenByAutoDelete OrElse material.IsReference() Then
          Continue For
        End If

        Dim wire = New GH_ModelRenderMaterial(doc, material.Id)
        ' Pulls the content so the list can show each material's DisplayName.
        wire.PullContent()
        listBox.Items.Add(wire)
      Next

      ' Reselect items:
      For Each current In PersistentData.OfType(Of GH_ModelRenderMaterial)()
        ' A stored material is reselected only if the list holds an item that compares equal to
        ' it.
        listBox.SelectedItems.Add(current)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      If TypeOf sender Is ListBox Then
        Dim lbox = DirectCast(sender, ListBox)
        ' The undo record is taken before the data changes, so undo restores the earlier
        ' selection.
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        ' The new data is exactly the current selection, in list order, and may include the
        ' default material.
        PersistentData.AppendRange(lbox.SelectedItems.OfType(Of GH_ModelRenderMaterial)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty overrides remove the single-prompt and collection-management menu items.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
