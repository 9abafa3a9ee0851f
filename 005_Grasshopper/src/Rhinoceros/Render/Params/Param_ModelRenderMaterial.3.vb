' Three Grasshopper parameter types for render data: a hidden one for model render materials, a
' hidden one for object render attributes, and a visible one for object material assignments. The
' two material parameters get values in two ways. One is a command-line prompt that matches a
' typed name against the active Rhino document's render materials. The other is a context-menu
' list box: Menu_CustomMultiValueItem builds the box, RefreshList fills it and preselects the
' current persistent data, and ListBox_SelectedIndexChanged writes the selection back as
' persistent data and expires the solution. Multi-value prompting always cancels for both material
' parameters.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Render

Namespace Grasshopper.Rhinoceros.Render.Params

  ''' <summary>
  ''' Parameter holding ModelRenderMaterial values, kept out of the toolbar, which can be set by
  ''' typing a material name or by picking from a list in its context menu.
  ''' </summary>
  Public Class Param_ModelRenderMaterial : Inherits ModelContentParam(Of ModelRenderMaterial)

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The fixed Guid is what identifies this parameter type, so it must never change once
        ' definitions have been saved with it.
        Return New Guid("{0B0088B7-9572-4E07-8F79-BFF2DEE3978A}")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                 "Model Material",
                 "Material",
                 "Contains a collection of model materials",
                 "Params", "Materials"))
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ModelRenderMaterial
      ' Conversion of any incoming data is left entirely to ModelRenderMaterial.Cast.
      Return ModelRenderMaterial.Cast(data)
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderMaterial) As GH_GetterResult

      ' With no active document there are no materials to search, so the prompt gives up
      ' immediately.
      Dim document = Instances.ActiveRhinoDoc
      If (document Is Nothing) Then Return GH_GetterResult.cancel

      ' The loop re-prompts after an unmatched name or an unhandled option, and ends only on
      ' success or on a getter result other than Nothing, Option or String.
      Do

        Dim getter As New Rhino.Input.Custom.GetString()
        ' A negative CurrentMaterialIndex means there is no current material, so "Default" is
        ' offered instead of a material name.
        Dim currentIndex = document.Materials.CurrentMaterialIndex
        If (currentIndex < 0) Then
          getter.SetDefaultString("Default")
        Else
          getter.SetDefaultString(document.Materials.Item(currentIndex).Name)
        End If
        getter.AcceptNothing(True)

        Dim defaultIndex = getter.AddOption("Default")

        getter.SetCommandPrompt($"{Me.TypeName} Name")
        getter.AcceptNothing(True)
        Select Case getter.Get()
          Case Rhino.Input.GetResult.Nothing, Rhino.Input.GetResult.Option
            ' An option or empty answer gives the Default value only when the Default option is the
            ' one reported. Anything else asks again without printing the "not present" message.
            If (getter.OptionIndex() <> defaultIndex) Then Continue Do
            value = ModelRenderMaterial.Default
            Return GH_GetterResult.success

          Case Rhino.Input.GetResult.String
            Dim name = getter.StringResult()
            ' The name must match exactly, and when several materials share a name the first one
            ' in document order is taken.
            Dim render = document.RenderMaterials.FirstOrDefault(
              Function(x) (x.Name = name))
            If (render IsNot Nothing) Then
              ' Only the material's Id is stored in the value, not the render content itself.
              value = New ModelRenderMaterial(render.Id)
              Return GH_GetterResult.success
            End If

          ' Cancel and any other result leave the loop, so the method returns cancel.
          Case Else
            Exit Do
        End Select
        ' Reached only when a typed name matched no material; the message is printed and the loop
        ' asks again.
        Rhino.RhinoApp.WriteLine($"{Me.TypeName} '{getter.StringResult()}' is not present on active Rhino document.")
      Loop
      Return GH_GetterResult.cancel

    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderMaterial)) As GH_GetterResult
      ' Several values cannot be picked at once from the command line, so this always reports
      ' cancel.
      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      ' Returning Nothing adds no item; the list is offered only when nothing is wired into the
      ' parameter and a document is open to list materials from.
      If (SourceCount > 0) OrElse (Instances.ActiveRhinoDoc Is Nothing) Then
        Return Nothing
      End If

      ' The interpolated literal produces the caption "Set Materials".
      Dim result As New ToolStripMenuItem($"Set {"Materials"}")

      ' Items are shown through their DisplayName, several can be selected with Shift or Ctrl, and
      ' the 150-pixel base size is scaled by the UI scale.
      Dim listBox = New ListBox() With
      {
        .DisplayMember = NameOf(IGH_StateAware.DisplayName),
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      ' The handler is attached before RefreshList runs; RefreshList detaches it while filling and
      ' re-attaches it at the end.
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(result.DropDown, listBox, Nothing, True,
                                             CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return result

    End Function

    ''' <summary>
    ''' Lists "Default" first, then the document's render materials in document order. It relies on
    ''' the caller having checked that a document is active, because the document is used here
    ''' without a null check.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)

      ' Without detaching the handler, each preselection below would fire
      ' ListBox_SelectedIndexChanged, which would clear and rewrite the persistent data halfway
      ' through filling the list.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      listBox.Items.Add(ModelRenderMaterial.Default)

      Dim document = Instances.ActiveRhinoDoc
      For Each content In document.RenderMaterials
        ' Contents hidden by auto-delete and reference contents are skipped;
        ' ModelRenderContent.Attributes.From likewise returns Nothing for reference content.
        If content.IsHiddenByAutoDelete Then Continue For
        If content.IsReference Then Continue For
        Dim value = New ModelRenderMaterial(content.Id)
        value.PullReference(document)
        listBox.Items.Add(value)
      Next

      ' A persistent value is highlighted only if it compares equal to one of the newly built
      ' items.
      For Each value In PersistentData.OfType(Of ModelRenderMaterial)()
        listBox.SelectedItems.Add(value)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Every selection change replaces the whole persistent data set with the current selection,
    ''' then notifies listeners and expires the solution so it recomputes.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim listBox = TryCast(sender, ListBox)
      If (listBox Is Nothing) Then Return

      ' The undo record is taken before Clear so that undo can restore the previous data.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelRenderMaterial)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)

    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      Return
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Return
    End Sub

  End Class

  ''' <summary>
  ''' Hidden parameter for ObjectRender values; it supplies only its identity, exposure, icon and
  ''' casting, and leaves everything else to ModelDataParam.
  ''' </summary>
  Public Class Param_ObjectRender : Inherits ModelDataParam(Of ObjectRender)

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3ABBDE21-9106-4846-882A-D1F8CA791CC0}")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                 "Object Render",
                 "Render",
                 "Contains a collection of object render attributes",
                 "Params", "Objects"))
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ObjectRender
      Return ObjectRender.Cast(data)
    End Function

  End Class

  ''' <summary>
  ''' Visible parameter for object material assignments. A value is either one of the special
  ''' sources ByLayer, ByParent or Default, or a specific model material wrapped in an
  ''' ObjectRenderMaterial.
  ''' </summary>
  Public Class Param_ObjectRenderMaterial : Inherits GH_PersistentParam(Of ObjectRenderMaterial)

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C17F7249-7F62-477D-B66D-FB79EF67EAE0}")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the eighth exposure group, with the dropdown flag added.
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(
                "Object Material",
                "Object Material",
                "Contains a collection of object materials",
                "Rhino", "Objects"))
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ObjectRenderMaterial
      Return ObjectRenderMaterial.Cast(data)
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectRenderMaterial) As GH_GetterResult

      Dim document = Instances.ActiveRhinoDoc
      If (document Is Nothing) Then Return GH_GetterResult.cancel

      ' Unlike the model material prompt, this one sets no default string and does not call
      ' AcceptNothing.
      Do
        Dim getter As New Rhino.Input.Custom.GetString()
        getter.SetCommandPrompt($"{Me.TypeName} Name")
        Dim byLayerIndex = getter.AddOption("ByLayer")
        Dim byParentIndex = getter.AddOption("ByParent")
        Dim defaultIndex = getter.AddOption("Default")
        Select Case getter.Get()
          ' Each of the three options maps to the matching ObjectRenderMaterial.Value, converted
          ' to ObjectRenderMaterial; any other option index asks again.
          Case Rhino.Input.GetResult.Nothing, Rhino.Input.GetResult.Option
            Dim optionIndex = getter.OptionIndex()
            If (optionIndex = byLayerIndex) Then
              value = CType(ObjectRenderMaterial.Value.ByLayer, ObjectRenderMaterial)
              Return GH_GetterResult.success
            ElseIf (optionIndex = byParentIndex) Then
              value = CType(ObjectRenderMaterial.Value.ByParent, ObjectRenderMaterial)
              Return GH_GetterResult.success
            ElseIf (optionIndex = defaultIndex) Then
              value = CType(ObjectRenderMaterial.Value.Default, ObjectRenderMaterial)
              Return GH_GetterResult.success
            End If
            Continue Do

          Case Rhino.Input.GetResult.String
            Dim name = getter.StringResult()
            Dim render = document.RenderMaterials.FirstOrDefault(
              Function(x) (x.Name = name))
            If (render IsNot Nothing) Then
              ' The matched material's Id is wrapped first in a ModelRenderMaterial and then in an
              ' ObjectRenderMaterial.
              value = New ObjectRenderMaterial(New ModelRenderMaterial(render.Id))
              Return GH_GetterResult.success
            End If

          Case Else
            Exit Do
        End Select
        Rhino.RhinoApp.WriteLine($"{Me.TypeName} '{getter.StringResult()}' is not present on active Rhino document.")
      Loop

      Return GH_GetterResult.cancel

    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <inheritdoc/>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      If (SourceCount > 0) OrElse (Instances.ActiveRhinoDoc Is Nothing) Then
        Return Nothing
      End If

      Dim result As New ToolStripMenuItem($"Set {"Materials"}")

      Dim listBox = New ListBox() With
      {
        .DisplayMember = NameOf(IGH_StateAware.DisplayName),
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(result.DropDown, listBox, Nothing, True,
                                             CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return result

    End Function

    Private Sub RefreshList(listBox As ListBox)

      Dim document = Instances.ActiveRhinoDoc
      ' Unlike the model material version, this one checks for an active document and leaves the
      ' list untouched when there is none.
      If (document Is Nothing) Then Return
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      ' The three special entries always come first, ahead of any document material.
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.ByLayer, ObjectRenderMaterial))
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.ByParent, ObjectRenderMaterial))
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.Default, ObjectRenderMaterial))

      ' Materials are sorted by name, with a null name treated as empty, so the names "Wood",
      ' Nothing and "Brick" list as "", "Brick" and "Wood".
      For Each content In document.RenderMaterials.OrderBy(Function(x) If(x.Name, String.Empty))
        If content.IsHiddenByAutoDelete Then Continue For
        If content.IsReference Then Continue For
        Dim value = New ModelRenderMaterial(content.Id)
        value.PullReference(document)
        listBox.Items.Add(New ObjectRenderMaterial(value))
      Next

      For Each value In PersistentData.OfType(Of ObjectRenderMaterial)()
        listBox.SelectedItems.Add(value)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim listBox = TryCast(sender, ListBox)
      If (listBox Is Nothing) Then Return

      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      ' Every list item is an ObjectRenderMaterial, so OfType only types the selection and drops
      ' nothing.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ObjectRenderMaterial)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)

    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Overriding with an empty body means the base class appends nothing to the menu here.
      Return
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' This empty override likewise leaves out whatever the base class would append for managing
      ' the collection.
      Return
    End Sub

  End Class

End Namespace
