' Defines three Grasshopper parameters for Rhino object attributes: display colour, display mode
' and visibility. The colour parameter takes values from a command-line prompt, or from a
' context-menu editor made of a source combo box and one colour picker that is reused across menu
' openings. Both menu controls record undo, replace persistent data with the single value built by
' GetAttributeFromSource, and expire the solution. The display-mode parameter prompts for a mode
' name or the by-view option, and offers a multi-select list of assignable modes whose selection
' becomes the persistent data. The visibility parameter only supplies its description, identity
' and casting.
Imports Grasshopper.Documentation
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  ''' Stores object display colours; its menu editor writes exactly one value per change, while
  ''' Prompt_Plural always cancels.
  ''' </summary>
  Public Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of GH_ObjectDisplayColor)

#Region "Instance"
    ''' <summary>
    ''' Last source picked in the combo box. It is kept across menu openings and decides whether the
    ''' custom picker starts out visible. When the menu opens on a single stored value, it is
    ''' synced to that value's source.
    ''' </summary>
    Private comboBoxSource As ObjectColorSource = ObjectColorSource.ColorFromLayer
    ''' <summary>
    ''' Single picker created in the constructor and appended to every menu; its Colour is read by
    ''' GetAttributeFromSource whenever the chosen source is custom.
    ''' </summary>
    Private colorPicker As GH_ColourPicker
#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Colour", "Display Colour", "Contains a collection of object display colours", "Rhino", "Objects"))

      ' Create the custom colour picker. It is only shown
      ' when the colour source is set to a custom colour
      Me.colorPicker = New GH_ColourPicker()
      Me.colorPicker.BackColor = SystemColors.Window
      ' Padding and width go through UiAdjust so the picker scales with the display setting.
      Me.colorPicker.Padding = New Padding(Global_Proc.UiAdjust(10))
      Me.colorPicker.Width = Global_Proc.UiAdjust(200)
      ' Red is what a Custom choice yields before any custom value has been stored, because
      ' GetAttributeFromSource reads this colour directly.
      Me.colorPicker.Colour = Color.Red

      ' Start with the object hidden
      Me.colorPicker.Hide()
      ' Hide and zero height are always set together so the hidden picker takes no space in the
      ' menu.
      Me.colorPicker.Height = 0

      ' Wired once here; because the same picker is reused, menu building must not add this
      ' handler again.
      AddHandler Me.colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
    End Sub

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayColor_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3653CF51-4FA3-473B-B742-746C59A33796}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDisplayColor
      Return GH_ObjectDisplayColor.PreferredCast(data)
    End Function

#Region "UI Methods"

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDisplayColor) As GH_GetterResult
      ' Without an active Rhino document the prompt cancels at once.
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return GH_GetterResult.cancel

      ' Repeats on an unknown option or an unparseable string; any other Get result leaves the
      ' loop and cancels.
      Do
        Dim gs As New Rhino.Input.Custom.GetString()
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        Dim byLayerIndex As Integer = gs.AddOption("ByLayer")
        Dim byParentIndex As Integer = gs.AddOption("ByParent")
        Dim byMaterialIndex As Integer = gs.AddOption("ByMaterial")

        Select Case gs.Get
          Case GetResult.Option
            Dim index As Integer = gs.OptionIndex()
            If index = byLayerIndex Then
              value = CType(GH_ObjectDisplayColor.Value.ByLayer, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            ElseIf index = byParentIndex Then
              value = CType(GH_ObjectDisplayColor.Value.ByParent, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            ElseIf index = byMaterialIndex Then
              value = CType(GH_ObjectDisplayColor.Value.ByMaterial, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            Else
              Continue Do
            End If
          Case GetResult.String
            ' Empty entries are dropped, so "255,,0,0" yields three parts and is read as RGB.
            Dim split As String() = gs.StringResult().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim r, g, b As Byte
            Dim a As Byte = 255
            ' Three parts are red, green, blue with full alpha, e.g. "255,128,0" gives an opaque
            ' orange; a part over 255 or non-numeric fails TryParse and falls through.
            If (split.Length = 3) AndAlso Byte.TryParse(split(0), r) AndAlso Byte.TryParse(split(1), g) AndAlso Byte.TryParse(split(2), b) Then
              value = New GH_ObjectDisplayColor(CType(ModelColor.FromArgb(r, g, b), GH_ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If
            ' Four parts put alpha first: "128,255,0,0" gives a=128, r=255, g=0, b=0.
            If (split.Length = 4) AndAlso Byte.TryParse(split(0), r) AndAlso Byte.TryParse(split(1), g) AndAlso Byte.TryParse(split(2), b) AndAlso Byte.TryParse(split(3), a) Then
              value = New GH_ObjectDisplayColor(CType(ModelColor.FromArgb(a, r, g, b), GH_ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If
            ' Last resort is a named colour; an unrecognised name gives a colour whose
            ' IsKnownColor is False.
            Dim c As Color = Color.FromName(gs.StringResult())
            If c.IsKnownColor Then
              value = New GH_ObjectDisplayColor(CType(CType(c, ModelColor), GH_ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If
            ' After this message the Select ends and the loop asks again.
            RhinoApp.WriteLine(String.Format("{0} '{1}' is not a valid colour.", TypeName, gs.StringResult()))
          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Empty override keeps the base single-value prompt item out of the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)

      ' The editor is only built when no sources are wired; with inputs nothing is appended.
      If SourceCount = 0 Then

        ' Create a label for the combo box so the user knows what is being manipulated
        Dim label As Label = New Label
        label.Font = menu.Font
        label.ForeColor = menu.ForeColor
        Dim padding As Padding = New Padding(0, 0, 0, 0)
        label.Margin = padding
        label.Padding = padding
        label.Text = "Set Colour Source"
        label.Dock = DockStyle.Fill
        label.TextAlign = ContentAlignment.MiddleLeft

        ' Create the common source combobox
        Dim selectionSource As ComboBox = New ComboBox()
        selectionSource.DropDownStyle = ComboBoxStyle.DropDownList
        selectionSource.Dock = DockStyle.Fill
        selectionSource.Items.Add("By Layer")
        selectionSource.Items.Add("By Parent")
        selectionSource.Items.Add("By Material")
        selectionSource.Items.Add("Custom…")

        ' When there is a single value, set the combo box to its colour source.
        ' Otherwise the combo box is cleared.
        Dim goo As GH_ObjectDisplayColor = PersistentData.AllData(True).OfType(Of GH_ObjectDisplayColor).FirstOrDefault()

        ' Only a single stored value syncs the remembered source; with zero or several values the
        ' combo box is blank but comboBoxSource keeps the last choice.
        If PersistentData.Count = 1 Then
          If goo IsNot Nothing Then Me.comboBoxSource = goo.Source
          If goo?.Source = ObjectColorSource.ColorFromLayer Then
            selectionSource.SelectedIndex = 0
          ElseIf goo?.Source = ObjectColorSource.ColorFromParent Then
            selectionSource.SelectedIndex = 1
          ElseIf goo?.Source = ObjectColorSource.ColorFromMaterial Then
            selectionSource.SelectedIndex = 2
          ElseIf goo?.Source = ObjectColorSource.ColorFromObject Then
            selectionSource.SelectedIndex = 3
          End If
        Else
          ' Index -1 shows no selection.
          selectionSource.SelectedIndex = -1
        End If

        ' Set on the combobox the events that must manipulate the custom colour
        AddHandler selectionSource.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged


        ' Create a 2column 1row Tablelayoutpanel to hold the label and combobox
        Dim sourceTablePanel As TableLayoutPanel = New TableLayoutPanel()

        sourceTablePanel.ColumnCount = 2
        sourceTablePanel.RowCount = 1
        ' Row height follows the combo box plus a small margin.
        sourceTablePanel.Height = selectionSource.Height + 4
        sourceTablePanel.Width = Global_Proc.UiAdjust(225)
        sourceTablePanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        sourceTablePanel.AutoSize = True
        sourceTablePanel.Dock = DockStyle.Fill
        sourceTablePanel.BackColor = SystemColors.Window
        ' Two equal percentage columns split the width between label and combo box.
        sourceTablePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        sourceTablePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))

        sourceTablePanel.Controls.Add(label, 0, 0)
        sourceTablePanel.Controls.Add(selectionSource, 1, 0)

        Grasshopper.Kernel.GH_DocumentObject.Menu_AppendCustomItem(menu, sourceTablePanel)

        Me.colorPicker.Font = menu.Font
        ' Visibility follows the current source. The colour is only
        ' synced when a custom value exists.
        If (Me.comboBoxSource = ObjectColorSource.ColorFromObject) Then
          If Not (goo Is Nothing) AndAlso goo.Source = ObjectColorSource.ColorFromObject Then
            ' The picker colour is only overwritten when the stored value is itself a custom
            ' colour.
            Me.colorPicker.Colour = CType(goo.Color.Value, Color)
          End If
          Me.colorPicker.Height = Me.colorPicker.DesiredHeight
          Me.colorPicker.Show()
        Else
          Me.colorPicker.Hide()
          Me.colorPicker.Height = 0
        End If

        ' Appended after the panel so the picker sits under the combo box.
        Grasshopper.Kernel.GH_DocumentObject.Menu_AppendCustomItem(menu, Me.colorPicker)
      End If

    End Sub

    ' -------------------- Menu handlers -------------------- '

    Private Sub ColorPicker_ColorChanged(ByVal sender As Object, ByVal e As EventArgs)
      ' Ignores events from any other sender type.
      If TypeOf sender Is GH_ColourPicker Then

        ' Undo is recorded before the data is cleared so the previous values can be restored.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        ' Replaces every stored value with one colour built from the remembered source and the
        ' picker's current colour.
        PersistentData.Append(CType(GetAttributeFromSource(Me.comboBoxSource), GH_ObjectDisplayColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)

      End If
    End Sub

    ''' <summary>
    ''' Forwards the event to a ColourEventHandler delegate stored in the picker's Tag; a missing or
    ''' differently typed Tag does nothing.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Dim picker As GH_ColourPicker = CType(sender, GH_ColourPicker)
      If Not (picker.Tag Is Nothing) AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        Dim eh As GH_DocumentObject.ColourEventHandler = CType(picker.Tag, GH_DocumentObject.ColourEventHandler)
        eh(picker, e)
      End If
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

      Dim combo As ComboBox = CType(sender, ComboBox)
      If Not (combo Is Nothing) Then

        ' Indices follow the item order added in the menu builder; index -1 matches no case and
        ' keeps the previous source.
        Select Case combo.SelectedIndex
          Case 0
            Me.comboBoxSource = ObjectColorSource.ColorFromLayer
          Case 1
            Me.comboBoxSource = ObjectColorSource.ColorFromParent
          Case 2
            Me.comboBoxSource = ObjectColorSource.ColorFromMaterial
          Case 3
            Me.comboBoxSource = ObjectColorSource.ColorFromObject
        End Select

        ' Shows the picker at its desired height only for Custom, otherwise collapses it,
        ' mirroring the menu builder.
        If (Me.comboBoxSource = ObjectColorSource.ColorFromObject) Then
          Me.colorPicker.Height = Me.colorPicker.DesiredHeight
          Me.colorPicker.Show()
        Else
          Me.colorPicker.Hide()
          Me.colorPicker.Height = 0
        End If

        ' Every selection change rewrites the data, even when the chosen source equals the stored
        ' one.
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        PersistentData.Append(CType(GetAttributeFromSource(Me.comboBoxSource), GH_ObjectDisplayColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Custom converts the picker colour through ModelColor into a value; every other source is
    ''' cast directly, e.g. ColorFromLayer becomes a by-layer value.
    ''' </summary>
    Private Function GetAttributeFromSource(ByVal source As ObjectColorSource) As GH_ObjectDisplayColor.Value
      Dim val As GH_ObjectDisplayColor.Value
      If source = ObjectColorSource.ColorFromObject Then
        val = CType(CType(colorPicker.Colour, ModelColor), GH_ObjectDisplayColor.Value)
      Else
        val = CType(source, GH_ObjectDisplayColor.Value)
      End If
      Return val
    End Function

    ''' <summary>
    ''' Empty override keeps the collection-management items out of the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Stores object display modes, edited by a name prompt or by a multi-select list in the context
  ''' menu.
  ''' </summary>
  Public Class Param_ObjectDisplayMode
    Inherits GH_ModelContentParam(Of GH_ModelDisplayMode)

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{8AA197E1-20FC-4662-8C05-1474668D3636}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayMode_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Mode", "Display Mode", "Contains a collection of object display modes", "Rhino", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelDisplayMode
      Return GH_ModelDisplayMode.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDisplayMode) As GH_GetterResult

      Dim gs As Rhino.Input.Custom.GetString
      Dim modeOption As Integer
      While True
        gs = New Rhino.Input.Custom.GetString
        ' The wireframe mode's local name is offered as the default string.
        gs.SetDefaultString(Rhino.Display.DisplayModeDescription.GetDisplayMode(Rhino.Display.DisplayModeDescription.WireframeId).LocalName)
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        gs.AcceptNothing(True)

        gs.AcceptNothing(True)
        ' The single option is labelled with the by-view value's display name.
        modeOption = gs.AddOption(GH_ModelDisplayMode.ByView.DisplayName)

        ' A typed string jumps to the name lookup; a non-matching option loops; anything else,
        ' including an empty answer, cancels.
        Select Case gs.Get()
          Case GetResult.String
            GoTo AssingDisplayModeByName
          Case GetResult.Option
            If (gs.OptionIndex() = modeOption) Then
              value = GH_ModelDisplayMode.ByView
              Return GH_GetterResult.success
            End If
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While

AssingDisplayModeByName:
      ' A name that matches no display mode cancels instead of asking again.
      Dim mode As Rhino.Display.DisplayModeDescription = Rhino.Display.DisplayModeDescription.FindByName(gs.StringResult)
      If (mode Is Nothing) Then
        Return GH_GetterResult.cancel
      End If
      ' Only the mode Id is kept; no document is passed.
      value = New GH_ModelDisplayMode(Nothing, mode.Id)
      Return GH_GetterResult.success

    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only with no wired sources and an active Rhino document; otherwise no
      ' item is added.
      If SourceCount = 0 AndAlso Not (Instances.ActiveRhinoDoc Is Nothing) Then
        Dim ts As ToolStripMenuItem = New ToolStripMenuItem(String.Format("Set {0}", "Display Modes"))
        Dim lb As ListBox = New ListBox()
        lb.BorderStyle = BorderStyle.FixedSingle
        ' Size scales with the UI scale factor.
        lb.Width = CInt(150 * GH_GraphicsUtil.UiScale)
        lb.Height = CInt(150 * GH_GraphicsUtil.UiScale)
        lb.SelectionMode = SelectionMode.MultiExtended
        lb.Sorted = False
        AddHandler lb.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(ts.DropDown, lb, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

        RefreshList(lb)
        Return ts
      End If
      Return Nothing
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is detached while rebuilding so clearing, adding and reselecting items do not
      ' rewrite persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      ' By-view is always the first entry.
      listBox.Items.Add(GH_ModelDisplayMode.ByView)

      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc

      For Each displayMode As Rhino.Display.DisplayModeDescription In Rhino.Display.DisplayModeDescription.GetDisplayModes()
        ' Only modes that allow per-object assignment are listed.
        If displayMode.AllowObjectAssignment Then
          Dim goo As New GH_ModelDisplayMode(Nothing, displayMode.Id)
          ' Content is pulled so the item can show the mode's details.
          goo.PullContent()
          listBox.Items.Add(goo)
        End If
      Next

      ' Stored values are selected by matching them against the list items with equality.
      For Each goo As GH_ModelDisplayMode In PersistentData.OfType(Of GH_ModelDisplayMode)()
        listBox.SelectedItems.Add(goo)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim lb As ListBox = TryCast(sender, ListBox)
      ' Replaces the data with the selected items in list order; an empty selection leaves the
      ' parameter with no persistent values.
      If lb IsNot Nothing Then
        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        PersistentData.Clear()
        PersistentData.AppendRange(lb.SelectedItems.OfType(Of GH_ModelDisplayMode)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty override keeps the single-value prompt item out of the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Empty override keeps the collection-management items out of the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class

  ''' <summary>
  ''' Visibility parameter kept out of the toolbar through hidden exposure; it supplies only
  ''' metadata and casting.
  ''' </summary>
  Public Class Param_ObjectVisibility
    Inherits GH_ModelDataParam(Of GH_ObjectVisibility)

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Visibility", "Visibility", "Contains a collection of object visibility attributes", "Params", "Visibility"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{7132AA5E-DB44-4AD4-AFBC-F5D9E424D254}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectVisibility
      Return GH_ObjectVisibility.PreferredCast(data)
    End Function
  End Class
End Namespace
