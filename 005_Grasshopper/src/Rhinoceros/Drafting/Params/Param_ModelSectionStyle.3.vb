' Defines a Grasshopper parameter that holds references to section styles of the active Rhino
' document. Values come from casting upstream data through ModelSectionStyle.Cast, from a
' command-line prompt that looks a style up by name, or from a multi-select list in the context
' menu. The list is filled from the document's section style table when the menu item is built,
' and each selection change is written straight into persistent data. The collection management
' entry is replaced by a command that opens the section styles page of document properties.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects.Tables

Namespace Grasshopper.Rhinoceros.Drafting.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
  Public NotInheritable Class Param_ModelSectionStyle
    Inherits ModelContentParam(Of ModelSectionStyle)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{464a648b-f8e7-435b-b867-7f962fb529c2}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelSectionStyle_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Section Style", "Section Style", "Contains a collection of model section styles", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelSectionStyle
      Return ModelSectionStyle.Cast(data)
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As ModelSectionStyle) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc

      ' Without an active Rhino document there is no style table to search, so the prompt cancels
      ' at once.
      If doc Is Nothing Then Return GH_GetterResult.cancel

      ' Repeats until a name resolves: an unknown name prints a message and asks again, while an
      ' empty entry (allowed by AcceptNothing) or Escape reaches Case Else and cancels.
      While True
        Dim getString As New Rhino.Input.Custom.GetString
        getString.SetCommandPrompt($"{TypeName} Name")
        getString.AcceptNothing(True)

        Select Case getString.Get()
          ' No options are added to the prompt, so nothing happens here and the loop asks again.
          Case Rhino.Input.GetResult.Option

          Case Rhino.Input.GetResult.String
            Dim text = getString.StringResult()
            ' Takes the first style whose name equals the typed text; deleted and reference styles
            ' are not filtered out here, unlike in the menu list.
            Dim type = doc.SectionStyles.FirstOrDefault(Function(x) x.Name = text)

            If type IsNot Nothing Then
              ' The value is built from the style's Id alone.
              value = New ModelSectionStyle(type.Id)
              Return GH_GetterResult.success
            Else
              Rhino.RhinoApp.WriteLine($"{TypeName} '{text}' is not present on active Rhino document.")
            End If

          Case Else
            Return GH_GetterResult.cancel

        End Select
      End While

      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Prompting for several styles is not offered, so this always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSectionStyle)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem
      ' Persistent data is only used while nothing is wired in, and the style table needs an
      ' active document, so in any other case no item is added.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim menuItem = New Windows.Forms.ToolStripMenuItem("Set Section Styles")
        ' MultiExtended allows Shift and Ctrl selection of several styles. Sorted stays False so
        ' None keeps index 0 ahead of the name-ordered styles. At a UiScale of 1.5 the box is 338
        ' by 225, because CInt rounds 337.5 to the even 338.
        Dim listBox = New Windows.Forms.ListBox With
            {
                .DisplayMember = "DisplayName",
                .BorderStyle = Windows.Forms.BorderStyle.FixedSingle,
                .Width = CInt(GH_GraphicsUtil.UiScale * 225.0F),
                .Height = CInt(GH_GraphicsUtil.UiScale * 150.0F),
                .SelectionMode = Windows.Forms.SelectionMode.MultiExtended,
                .Sorted = False
            }

        ' Attached before filling; RefreshList detaches it while it works and attaches it again at
        ' the end.
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CInt(GH_GraphicsUtil.UiScale * 150.0F), True)

        RefreshList(listBox)

        Return menuItem
      End If

      Return Nothing
    End Function
    Private Sub RefreshList(listBox As Windows.Forms.ListBox)
      ' Detached so that restoring the current selection below does not fire the handler and
      ' rewrite persistent data with a partial selection.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()
      ' None always sits first so the parameter can be set to no style.
      listBox.Items.Add(ModelSectionStyle.None)

      Dim doc = Instances.ActiveRhinoDoc
      For Each type In doc.SectionStyles.OrderBy(Function(x) x.Name)
        ' Deleted and reference entries are skipped, so only live styles of this document can be
        ' picked.
        If Not type.IsDeleted AndAlso Not type.IsReference Then
          Dim typeInstance = New ModelSectionStyle(type.Id)
          typeInstance.PullReference(doc)

          listBox.Items.Add(typeInstance)
        End If
      Next

      ' Reselects whichever listed entries SelectedContent returns, so the list opens showing the
      ' current value.
      For Each selectedItem In SelectedContent(listBox.Items.OfType(Of ModelSectionStyle))
        listBox.SelectedItems.Add(selectedItem)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim listBox = TryCast(sender, Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        ' Records an undo step, then replaces all persistent data with the selected styles in list
        ' order; clearing the selection leaves the data empty.
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelSectionStyle))
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        ' The owning document's reference table is cleared after the data change and before the
        ' solution is expired; the call is skipped when there is no owning document.
        OnPingDocument()?.ClearReferenceTable()

        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The empty prompt overrides remove the default Set One and Set Multiple menu items.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)

    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)

    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
      AppendDocumentMenuItems(menu)
    End Sub
    ''' <summary>
    ''' Shared and Friend so other parameters in the assembly can add the same menu entry.
    ''' </summary>
    Friend Shared Sub AppendDocumentMenuItems(menu As Windows.Forms.ToolStripDropDown)
      GH_DocumentObject.Menu_AppendItem(menu, "Manage Document Styles…", AddressOf Menu_ManageDocumentItems, True, False)
    End Sub
    Private Shared Sub Menu_ManageDocumentItems(sender As Object, e As EventArgs)
      Dim doc = Instances.ActiveRhinoDoc
      If doc IsNot Nothing Then
        ' In the script, '!' cancels any running command, '_' selects the English command name and
        ' '-' the command-line form, opening the section styles page; False turns off echo.
        Rhino.RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-DocumentPropertiesPage _SectionStyles", False)
      End If
    End Sub
  End Class
End Namespace
