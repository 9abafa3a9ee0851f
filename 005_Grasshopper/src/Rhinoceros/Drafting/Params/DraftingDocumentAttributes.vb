' Defines three Grasshopper parameters for Rhino drafting data: model section styles, object
' drafting attributes and object print colours. The section style parameter gets values by name
' from the Rhino command line, or from a multi-select list of the active document's section styles
' in its context menu. Each change in that list replaces the stored values, records an undo event
' and expires the solution. The print colour parameter accepts ByLayer, ByParent or ByDisplay, or
' a typed RGB, ARGB or named colour. Its menu pairs a combo box with a colour picker that each
' hold the other in Tag, so either handler can rebuild the single stored value. The drafting
' attributes parameter only supplies its identity, icon and cast.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Param_ModelSectionStyle represents a section style parameter in the Grasshopper
  ''' environment...
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
  Public NotInheritable Class Param_ModelSectionStyle
    Inherits Rhinoceros.Params.ModelContentParam(Of ModelSectionStyle)

    ''' <summary>
    ''' Grasshopper uses this id to recreate the parameter when files are loaded, so it must stay
    ''' constant once published.
    ''' </summary>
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

    Protected Overrides ReadOnly Property Icon As Bitmap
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
      ' With no active Rhino document there are no section styles to search, so the prompt cancels
      ' at once.
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      ' The loop keeps prompting after an unknown name. It ends only on success, or when Get
      ' returns anything other than Option or String.
      While True
        Dim gs As New Rhino.Input.Custom.GetString
        gs.SetCommandPrompt($"{TypeName} Name")
        ' Pressing Enter with no text returns GetResult.Nothing, which reaches Case Else, leaves
        ' the loop and yields cancel.
        gs.AcceptNothing(True)
        Select Case gs.Get
          ' No options are added to this prompt, so an Option result does nothing and the loop
          ' asks again.
          Case Rhino.Input.GetResult.Option
          Case Rhino.Input.GetResult.String
            ' The first style in the document whose Name equals the typed text is used, so with
            ' duplicate names the later ones can't be picked here.
            Dim style = doc.SectionStyles.FirstOrDefault(Function(x) x.Name = gs.StringResult)
            If style IsNot Nothing Then
              ' The value keeps the style's Id rather than its name, so renaming the style later
              ' doesn't break the reference.
              value = New ModelSectionStyle(style.Id)
              Return GH_GetterResult.success
            Else
              Rhino.RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not present on active Rhino document.")
            End If
          Case Else : Exit While
        End Select
      End While
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSectionStyle)) As GH_GetterResult
      ' Picking several section styles at the command line isn't supported; the list in the
      ' context menu covers that case.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when no wires feed this parameter and a Rhino document is open;
      ' otherwise no menu item is added.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim styles_item = New ToolStripMenuItem("Set Section Styles")
        ' Sorted is off so the list keeps the order RefreshList builds: None first, then the
        ' styles by name. MultiExtended allows Shift and Ctrl selection.
        Dim styles_list = New ListBox With {
          .DisplayMember = NameOf(ModelSectionStyle.DisplayName),
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(225 * GH_GraphicsUtil.UiScale),
          .Height = CInt(150 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }
        AddHandler styles_list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(styles_item.DropDown, styles_list, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        ' The list is filled after the handler is attached, and RefreshList detaches the handler
        ' for the duration of the fill.
        RefreshList(styles_list)
        Return styles_item
      Else
        Return Nothing
      End If
    End Function

    Private Sub RefreshList(listBox As ListBox)
      ' The handler is detached so that clearing, adding and reselecting items in code doesn't
      ' fire ListBox_SelectedIndexChanged and overwrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      ' ModelSectionStyle.None always heads the list, so the user can choose no style explicitly.
      listBox.Items.Add(ModelSectionStyle.None)
      Dim doc = Instances.ActiveRhinoDoc
      ' Styles are listed alphabetically. Deleted styles and reference styles are skipped, so only
      ' the document's own live styles can be chosen.
      For Each mat In doc.SectionStyles.OrderBy(Function(x) x.Name)
        If Not mat.IsDeleted AndAlso Not mat.IsReference Then
          Dim model_section_style = New ModelSectionStyle(mat.Id)
          ' Each entry is bound to the active document through PullReference before it is added
          ' for display.
          model_section_style.PullReference(doc)
          listBox.Items.Add(model_section_style)
        End If
      Next
      ' Items reported by SelectedContent are selected again, so reopening the menu shows the
      ' current persistent data as the selection.
      For Each className In SelectedContent(listBox.Items.OfType(Of ModelSectionStyle))
        listBox.SelectedItems.Add(className)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        ' The undo record is taken before the persistent data changes, so undo restores the
        ' previous selection.
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        ' The whole current selection replaces the stored values. For example, selecting None and
        ' two styles stores those three values, and an empty selection stores nothing.
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelSectionStyle))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' The null-conditional call skips this step when the parameter doesn't belong to a
        ' document.
        OnPingDocument()?.ClearReferenceTable()
        ' Expiring with True asks the document to recompute the solution, so downstream objects
        ' see the new styles.
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'Doesn't make sense to add single 
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'Doesn't make sense to add multiple
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      ' The usual collection manager is replaced by a single menu item that opens Rhino's section
      ' style page.
      AppendDocumentMenuItems(menu)
    End Sub
    ''' <summary>
    ''' Being Friend Shared, this menu item can be added by other parameters in the same assembly
    ''' without an instance of this class.
    ''' </summary>
    Friend Shared Sub AppendDocumentMenuItems(ByVal menu As ToolStripDropDown)
      Menu_AppendItem(menu, "Manage Document Styles…", AddressOf Menu_ManageDocumentItems, True, False)
    End Sub

    Private Shared Sub Menu_ManageDocumentItems(sender As Object, e As EventArgs)
      Dim doc = Instances.ActiveRhinoDoc
      ' In Rhino scripts the leading "!" cancels any running command, "_" uses the English command
      ' name and "-" runs the command-line form. The page opens in the document the parameter is
      ' working with.
      If doc IsNot Nothing Then Rhino.RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-DocumentPropertiesPage _SectionStyles", False)
    End Sub

  End Class

  ''' <summary>
  ''' Param_ObjectDrafting represents an object drafting attributes parameter in the Grasshopper
  ''' environment...
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  Public NotInheritable Class Param_ObjectDrafting
    Inherits Rhinoceros.Params.ModelDataParam(Of ObjectDrafting)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter out of the toolbar; it can still be created by id
        ' or through autocomplete.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ObjectDrafting
      ' Incoming data of any type is converted through ObjectDraftingColor.Cast rather than the
      ' base conversion.
      Return ObjectDrafting.Cast(data)
    End Function


  End Class

  ''' <summary>
  ''' Param_ObjectDraftingColor represents an object print colour parameter in the Grasshopper
  ''' environment...
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{bb2047a6-209d-4313-9b94-26ad886b0ec2}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{bb2047a6-209d-4313-9b94-26ad886b0ec2}")>
  Public NotInheritable Class Param_ObjectDraftingColor
    Inherits GH_PersistentParam(Of ObjectDraftingColor)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3E972AA1-906F-4957-9E1F-956CB1429030}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingColour_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Print Colour", "Print Colour", "Contains a collection of object print colours", "Rhino", "Params"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ObjectDraftingColor
      Return ObjectDraftingColor.Cast(data)
    End Function

    'Prompt for a single colour
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingColor) As GH_GetterResult
      ' Without an active Rhino document the prompt cancels before asking anything.
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel
      While True
        Dim gs As New Rhino.Input.Custom.GetString
        gs.SetCommandPrompt($"{TypeName} Name")
        ' AddOption returns the index of each option, which is matched against OptionIndex below.
        Dim key_bylayer = gs.AddOption("ByLayer")
        Dim key_byparent = gs.AddOption("ByParent")
        Dim key_bydisplay = gs.AddOption("ByDisplay")
        Select Case gs.Get
          Case Rhino.Input.GetResult.Option
            ' An option index that matches none of the three falls out of this Select, and the
            ' loop prompts again.
            Select Case gs.OptionIndex
              Case key_bylayer : value = ObjectDraftingColor.Value.ByLayer : Return GH_GetterResult.success
              Case key_byparent : value = ObjectDraftingColor.Value.ByParent : Return GH_GetterResult.success
              Case key_bydisplay : value = ObjectDraftingColor.Value.ByDisplay : Return GH_GetterResult.success
            End Select
          Case Rhino.Input.GetResult.String
            ' Text is split on commas and empty parts are dropped. For example, "255,0,0" gives
            ' three parts and opaque red, and "128,255,0,0" gives four parts, read as alpha 128
            ' then red, green and blue.
            Dim rgbtext = gs.StringResult.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim r, g, b As Byte
            ' Alpha defaults to 255, so the three-part form is always fully opaque.
            Dim a As Byte = 255
            ' Byte.TryParse rejects values outside 0–255, so "300,0,0" fails both numeric forms
            ' and is tried as a colour name instead.
            If rgbtext.Length = 3 AndAlso Byte.TryParse(rgbtext(0), r) AndAlso Byte.TryParse(rgbtext(1), g) AndAlso Byte.TryParse(rgbtext(2), b) Then
              value = New ObjectDraftingColor(ModelColor.FromArgb(r, g, b))
              Return GH_GetterResult.success
            ElseIf rgbtext.Length = 4 AndAlso Byte.TryParse(rgbtext(0), r) AndAlso Byte.TryParse(rgbtext(1), g) AndAlso Byte.TryParse(rgbtext(2), b) AndAlso Byte.TryParse(rgbtext(3), a) Then
              value = New ObjectDraftingColor(ModelColor.FromArgb(a, r, g, b))
              Return GH_GetterResult.success
            Else

              ' Color.FromName returns a colour with IsKnownColor False for unrecognised text, so
              ' only system-known names such as "Red" are accepted.
              Dim c = Drawing.Color.FromName(gs.StringResult)
              If c.IsKnownColor Then
                value = New ObjectDraftingColor(CType(c, ModelColor))
                Return GH_GetterResult.success
              End If

            End If
            ' Every failed parse ends here with a message, and the loop asks again.
            Rhino.RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not a valid colour.")
          Case Else : Exit While
        End Select
      End While
      Return GH_GetterResult.cancel
    End Function

    'No plural colour support
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    'Doesn't make sense to add a single prompt option
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'Intentionally left empty
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)

      'Don't add options if we have something connected
      If SourceCount > 0 Then Return

      Dim padding As New Padding(14, 0, 0, 0)
      Dim label As New Label With {
          .Font = menu.Font,
          .ForeColor = menu.ForeColor,
          .Margin = padding,
          .Padding = padding,
          .Text = "Drafting Colour",
          .Dock = DockStyle.Fill,
          .TextAlign = ContentAlignment.MiddleLeft
        }

      Dim combo As New ComboBox With {
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Dock = DockStyle.Fill
      }
      combo.Margin = New Padding(0, 0, 10, 0)
      combo.Items.Add("By Layer")
      combo.Items.Add("By Parent")
      combo.Items.Add("By Display")
      ' The order of these items must match the indices used by ColorSource and by the start-state
      ' Select below: Custom is index 3.
      combo.Items.Add("Custom…")

      'set start state of combobox
      Dim firstcolor = PersistentData.AllData(True).OfType(Of ObjectDraftingColor).FirstOrDefault
      ' With zero or several stored values no item is preselected, because one combo choice can't
      ' show them all.
      If PersistentData.Count = 1 Then
        Select Case firstcolor?.Source
          Case ObjectPlotColorSource.PlotColorFromLayer : combo.SelectedIndex = 0
          Case ObjectPlotColorSource.PlotColorFromParent : combo.SelectedIndex = 1
          Case ObjectPlotColorSource.PlotColorFromDisplay : combo.SelectedIndex = 2
          Case ObjectPlotColorSource.PlotColorFromObject : combo.SelectedIndex = 3
        End Select
      Else
        combo.SelectedIndex = -1
      End If

      ' The handler is attached after the initial SelectedIndex is set, so showing the menu
      ' doesn't rewrite the persistent data.
      AddHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      Dim layout As New TableLayoutPanel With {
        .ColumnCount = 2,
        .RowCount = 1
      }
      layout.Height = combo.Height + 4
      layout.Width = Global_Proc.UiAdjust(225)
      layout.AutoSizeMode = AutoSizeMode.GrowAndShrink
      layout.AutoSize = True
      layout.Dock = DockStyle.Fill
      With layout

        ' Percent column styles are relative, so two equal values split the width evenly between
        ' the label and the combo box.
        .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))

        .Controls.Add(label, 0, 0)
        .Controls.Add(combo, 1, 0)

      End With

      Menu_AppendCustomItem(menu, layout)

      ' Red is only the picker's starting colour when no custom colour is stored.
      Dim colorPicker As New GH_ColourPicker With {
        .BackColor = SystemColors.Window,
        .Padding = New Padding(Global_Proc.UiAdjust(10)),
        .Width = Global_Proc.UiAdjust(200),
        .Colour = System.Drawing.Color.Red
      }

      ' The picker is hidden and given zero height, so it takes no space in the menu until Custom
      ' is chosen.
      colorPicker.Hide()
      colorPicker.Height = 0

      AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
      colorPicker.Font = menu.Font

      ' When Custom is preselected, the picker is restored to the stored colour and shown at full
      ' height.
      If combo.SelectedIndex = 3 Then
        If firstcolor IsNot Nothing Then
          colorPicker.Colour = firstcolor.Color.Value
        End If
        colorPicker.Height = colorPicker.DesiredHeight

        colorPicker.Show()
      Else
        colorPicker.Hide()
        colorPicker.Height = 0
      End If

      ' Each control keeps its partner in Tag, so either event handler can rebuild the value from
      ' both without fields on the parameter.
      combo.Tag = colorPicker
      colorPicker.Tag = combo

      Menu_AppendCustomItem(menu, colorPicker)

    End Sub

    ''' <summary>
    ''' Index −1, meaning nothing selected, and any unmapped index fall back to PlotColorFromLayer.
    ''' </summary>
    Private Shared Function ColorSource(cbox As ComboBox) As ObjectPlotColorSource
      Select Case cbox.SelectedIndex
        Case 0 : Return ObjectPlotColorSource.PlotColorFromLayer
        Case 1 : Return ObjectPlotColorSource.PlotColorFromParent
        Case 2 : Return ObjectPlotColorSource.PlotColorFromDisplay
        Case 3 : Return ObjectPlotColorSource.PlotColorFromObject
        Case Else : Return ObjectPlotColorSource.PlotColorFromLayer
      End Select

    End Function
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim colorPicker = TryCast(sender, GH_ColourPicker)
      Dim combo = TryCast(colorPicker?.Tag, ComboBox)
      ' Both controls must be present, because the value is built from the combo's source and the
      ' picker's colour.
      If colorPicker Is Nothing OrElse combo Is Nothing Then Return
      RecordPersistentDataEvent($"Set: {NickName}")


      PersistentData.Clear()

      ' Persistent data is cleared and then holds exactly one value, built from the current combo
      ' and picker state.
      PersistentData.Append(ToDraftingColor(combo, colorPicker))


      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Dim picker = DirectCast(sender, GH_ColourPicker)

      If (picker.Tag IsNot Nothing) AndAlso (TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler) Then

        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo = DirectCast(sender, ComboBox)
      Dim colorPicker = DirectCast(combo?.Tag, GH_ColourPicker)
      If combo Is Nothing OrElse colorPicker Is Nothing Then Return
      ' The picker is shown only for the Custom source; for the other sources it collapses to zero
      ' height.
      If ColorSource(combo) = ObjectPlotColorSource.PlotColorFromObject Then
        colorPicker.Height = colorPicker.DesiredHeight
        colorPicker.Show()
      Else
        colorPicker.Hide()
        colorPicker.Height = 0
      End If

      ' As in the picker handler, an undo record is taken before the single stored value is
      ' replaced.
      RecordPersistentDataEvent($"Set: {NickName}")

      PersistentData.Clear()


      PersistentData.Append(ToDraftingColor(combo, colorPicker))

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)

    End Sub
    ''' <summary>
    ''' Only the Custom source uses the picker's colour; the other sources return the plot colour
    ''' source itself. Both returns, and the caller's Append, rely on conversions defined on
    ''' ObjectDraftingColor and its Value type.
    ''' </summary>
    Private Shared Function ToDraftingColor(combo As ComboBox, picker As GH_ColourPicker) As ObjectDraftingColor.Value
      Dim source = ColorSource(combo)

      If source = ObjectPlotColorSource.PlotColorFromObject Then
        Return CType(picker.Colour, ModelColor)
      Else
        Return source
      End If

    End Function

    'Doesn't make sense to add manager option for colours, they need to be custom handled
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'Intentionally Left Empty
    End Sub

  End Class
End Namespace
