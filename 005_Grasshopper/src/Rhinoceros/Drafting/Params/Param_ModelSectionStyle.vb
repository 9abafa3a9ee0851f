' Declares a Grasshopper parameter whose values are references to section styles in the active
' Rhino document. Data arrives by casting through ModelSectionStyle.Cast, by typing a style name
' at a command-line prompt, or by picking styles in a context-menu list. RefreshList fills that
' list from the document's style table, and ListBox_SelectedIndexChanged copies each new selection
' into persistent data and expires the solution. RefreshList detaches that handler for the
' duration of the rebuild. The manage-collection menu is replaced with a command that opens the
' document's section style settings.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects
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

#Region "Exposure"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Secondary tier combined with dropdown places this parameter among the less prominent
        ' items of its panel.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

#Region "Icons"

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelSectionStyle_24x24
      End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Section Style", "Section Style", "Contains a collection of model section styles", "Params", "Rhino"))
    End Sub

#End Region

#Region "Casting"

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelSectionStyle
      Return ModelSectionStyle.Cast(data)
    End Function

#End Region

#Region "Input"

    Protected Overrides Function Prompt_Singular(ByRef value As ModelSectionStyle) As GH_GetterResult
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      ' No active document means no style table to search, so cancel immediately.
      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      ' Keeps prompting until a name matches: a miss prints a message and asks again, while an
      ' empty entry (allowed by AcceptNothing) or Escape exits the loop and cancels.
      Do
        Dim gs As New Rhino.Input.Custom.GetString()
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        gs.AcceptNothing(True)
        Select Case gs.Get()
          ' The prompt defines no options, so this branch does nothing and the loop asks again.
          Case Rhino.Input.GetResult.Option
          Case Rhino.Input.GetResult.String
            Dim styleName = gs.StringResult()
            ' First style whose name equals the input; this search includes deleted and reference
            ' styles, which the menu list leaves out.
            Dim found = doc.SectionStyles.FirstOrDefault(Function(x) x.Name = styleName)
            If found IsNot Nothing Then
              ' Only the Id of the found style is used to build the value.
              value = New ModelSectionStyle(found.Id)
              Return GH_GetterResult.success
            Else
              Rhino.RhinoApp.WriteLine(String.Format("{0} '{1}' is not present on active Rhino document.", TypeName, gs.StringResult()))
            End If
          Case Else
            Exit Do
        End Select
      Loop
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Multiple-value prompting is not supported; always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSectionStyle)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Menu"

    Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem

      ' Show item only when the parameter is empty and we have an active Rhino document
      If SourceCount <> 0 Then
        ' Wired sources override persistent data, so a list here would have no effect.
        Return Nothing
      End If
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return Nothing
      End If

      ' Parent toolstrip menu item
      Dim menuItem As New Windows.Forms.ToolStripMenuItem(String.Format("Set {0}", "Section Styles"))

      ' Sub menu contents
      Dim listBox As New Windows.Forms.ListBox
      ' DisplayName is the property each ModelSectionStyle shows as its list text.
      listBox.DisplayMember = "DisplayName"
      listBox.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
      ' Scaled by UiScale, e.g. 1.25 gives 225 * 1.25 = 281.25, which CInt rounds to 281 pixels
      ' wide.
      listBox.Width = CInt(GUI.GH_GraphicsUtil.UiScale * 225)
      listBox.Height = CInt(GUI.GH_GraphicsUtil.UiScale * 150)
      ' MultiExtended allows several styles with Shift and Ctrl; Sorted is off so the None entry
      ' stays first.
      listBox.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
      listBox.Sorted = False

      ' Add sub menu
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      ' The handler is attached before the list is filled, since RefreshList removes it during the
      ' rebuild and adds it back at the end.
      GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CInt(GUI.GH_GraphicsUtil.UiScale * 150), True)
      ' Fills items and restores the selection.
      RefreshList(listBox)

      Return menuItem
    End Function

    Private Sub RefreshList(ByVal listBox As Windows.Forms.ListBox)
      ' Removed for the rebuild so that selecting the current values below does not trigger the
      ' handler and rewrite persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      ' Special "None" subentity
      listBox.Items.Add(ModelSectionStyle.None)

      ' Current document subentities
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      ' Styles are listed by name, after the None entry at index 0.
      For Each entity In doc.SectionStyles.OrderBy(Function(x) x.Name)
        ' Deleted and reference entries are not offered.
        If entity.IsDeleted OrElse entity.IsReference Then Continue For
        Dim content As New ModelSectionStyle(entity.Id)
        ' PullReference(doc) is called on each entry before it is listed.
        content.PullReference(doc)
        listBox.Items.Add(content)
      Next

      ' SelectedContent returns which of the listed entries to preselect, so the list opens on the
      ' parameter's current value.
      For Each item As ModelSectionStyle In Me.SelectedContent(listBox.Items.OfType(Of ModelSectionStyle))
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        ' Records an undo step before the persistent data is replaced.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        ' The new data is exactly the selected styles in list order; an empty selection leaves no
        ' values.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelSectionStyle))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' Clears the reference table of the owning document, if any, before the solution is
        ' expired.
        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty overrides drop the default prompt items from the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      AppendDocumentMenuItems(menu)
    End Sub

    ''' <summary>
    ''' Friend and Shared so other parameters in the assembly can offer the same entry.
    ''' </summary>
    Friend Shared Sub AppendDocumentMenuItems(ByVal menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendItem(menu, "Manage Document Styles…", AddressOf Menu_ManageDocumentItems, True, False)
    End Sub

    Private Shared Sub Menu_ManageDocumentItems(ByVal sender As Object, ByVal e As EventArgs)
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      If doc IsNot Nothing Then
        ' The script opens the section styles page of document properties: '!' cancels a running
        ' command, '_' means the English command name, '-' the command-line form, and False
        ' disables echo.
        Rhino.RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-DocumentPropertiesPage _SectionStyles", False)
      End If
    End Sub

#End Region

  End Class
End Namespace
