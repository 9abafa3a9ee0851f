' Defines two Grasshopper parameters for Rhino display attributes, compiled only when RHINO_SDK is
' defined: one holds item display colours and one holds model display modes. Each offers a
' command-line prompt for a single value, and each builds its own context-menu editor in place of
' the standard picker and collection dialogue. Every edit made through those menu controls follows
' the same order: record an undo event, replace the persistent data, raise the object-changed
' event, then expire the solution. The colour editor links a combo box and a colour picker through
' their Tag properties, and the display-mode editor fills a multi-select list from Rhino's display
' modes.
#If RHINO_SDK Then
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Display.Params
  ''' <summary>
  ''' Autocomplete hints on the input side for three component ids and on the output side for one;
  ''' the last id appears on both sides.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  Public NotInheritable Class Param_ItemDisplayColor
    Inherits GH_PersistentParam(Of ItemDisplayColor)

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Item Display Colour", "Display Colour", "Contains a collection of item display colours", "Rhino", "Objects"))
    End Sub
#End Region

#Region "IGH_ComponentParameter"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' The id identifies this parameter type and must stay constant so documents that store it
        ' still resolve to this class.
        Return New Guid("{469638DB-9AC7-4154-9F80-19E6AD15C8C2}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayColor_24x24
      End Get
    End Property
#End Region

#Region "Custom methods"
    ''' <summary>
    ''' All conversion of incoming data is delegated to ItemDisplayColor.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ItemDisplayColor
      Return ItemDisplayColor.Cast(data)
    End Function

    ''' <summary>
    ''' Loops until a valid value is given or the prompt ends: an option picks a colour source, and
    ''' typed text is tried first as comma-separated RGB or RGBA bytes and then as a known colour
    ''' name. Invalid text prints a message and asks again. Cancel and any other result return
    ''' cancel. Without an active Rhino document the prompt never appears.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ItemDisplayColor) As GH_GetterResult
      If ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      While True
        ' A new getter is built on each pass, so the three options are added fresh every time the
        ' prompt repeats.
        Dim go = New GetString()
        go.SetCommandPrompt(TypeName + " Name")

        Dim byLayer = go.AddOption("ByLayer")
        Dim byParent = go.AddOption("ByParent")
        Dim byItem = go.AddOption("ByObject")

        Dim res = go.Get()

        If res = GetResult.Option Then
          Dim op = go.OptionIndex()

          If op = byLayer Then
            value = ItemDisplayColor.Value.ByLayer
            Return GH_GetterResult.success
          ElseIf op = byParent Then
            value = ItemDisplayColor.Value.ByParent
            Return GH_GetterResult.success
          ElseIf op = byItem Then
            value = ItemDisplayColor.Value.ByObject
            Return GH_GetterResult.success
          End If


        ElseIf res = GetResult.String Then
          Dim r = go.StringResult()
          ' Empty pieces are dropped, so "10,,20,30" gives three parts. Byte.TryParse allows
          ' surrounding spaces, so "255, 128, 0" yields red 255, green 128, blue 0.
          Dim rgba = r.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
          Dim red As Byte
          Dim green As Byte
          Dim blue As Byte
          ' Alpha stays opaque unless a fourth part is supplied.
          Dim alpha As Byte = 255

          If rgba.Length = 3 Then
            Dim rOk = Byte.TryParse(rgba(0), red)
            Dim gOk = Byte.TryParse(rgba(1), green)
            Dim bOk = Byte.TryParse(rgba(2), blue)

            If rOk AndAlso gOk AndAlso bOk Then
              value = New ItemDisplayColor(ModelColor.FromArgb(red, green, blue))
              Return GH_GetterResult.success
            End If
          ElseIf rgba.Length = 4 Then
            ' The input order is R,G,B,A, while FromArgb takes alpha first. For example,
            ' "200,0,0,128" gives red 200 at alpha 128.
            Dim rOk = Byte.TryParse(rgba(0), red)
            Dim gOk = Byte.TryParse(rgba(1), green)
            Dim bOk = Byte.TryParse(rgba(2), blue)
            Dim aOk = Byte.TryParse(rgba(3), alpha)

            If rOk AndAlso gOk AndAlso bOk AndAlso aOk Then
              value = New ItemDisplayColor(ModelColor.FromArgb(alpha, red, green, blue))
              Return GH_GetterResult.success
            End If
          End If

          ' Reached when the part count is neither 3 nor 4 or any part fails to parse. For
          ' example, "300,0,0" overflows a byte, and "Red" is then tried as a colour name.
          Dim k = Color.FromName(go.StringResult())

          If k.IsKnownColor Then
            value = New ItemDisplayColor(CType(k, ModelColor))
            Return GH_GetterResult.success
          End If

          ' After the message the loop prompts again, rather than cancelling.
          RhinoApp.WriteLine(String.Format("{0} '{1}' is not a valid colour.", TypeName, go.StringResult()))
        Else
          Exit While
        End If
      End While

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ItemDisplayColor)) As GH_GetterResult
      ' Prompting for several colours is not supported; it always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' N.B. If we override this method, we prevent the standard item picker interface
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The editor is offered only when no wires feed the parameter.
      If SourceCount <> 0 Then Return
      Dim padding = New Padding(14, 0, 0, 0)
      Dim lbl = New Label() With {
        .Font = menu.Font,
        .ForeColor = menu.ForeColor,
        .Margin = padding,
        .Padding = padding,
        .Text = Name,
        .Dock = DockStyle.Fill,
        .TextAlign = ContentAlignment.MiddleLeft
      }

      Dim combo = New ComboBox() With {
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Dock = DockStyle.Fill
      }
      combo.Margin = New Padding(0, 0, 10, 0)

      combo.Items.Add("By Layer")
      combo.Items.Add("By Parent")
      combo.Items.Add("By Object")
      combo.Items.Add("Custom…")

      ' The first stored ItemDisplayColor, or Nothing when the persistent data holds none.
      Dim selected = PersistentData.AllData(True).OfType(Of ItemDisplayColor)().FirstOrDefault()

      ' The combo is preselected only when exactly one value is stored. With zero or several
      ' values, or a source matching no case, nothing is selected.
      If PersistentData.Count = 1 Then
        Select Case selected?.Source
          Case ItemColorSource.ColorFromLayer
            combo.SelectedIndex = 0

          Case ItemColorSource.ColorFromParent
            combo.SelectedIndex = 1

          Case ItemColorSource.ColorFromObject
            combo.SelectedIndex = 2

          ' Source value 4 pairs with the fourth entry, "Custom…", matching the mapping in
          ' ColorSource.
          Case CType(4, ItemColorSource)
            combo.SelectedIndex = 3
        End Select
      Else
        combo.SelectedIndex = -1
      End If

      ' The handler is attached after the initial selection, so preselecting does not rewrite the
      ' persistent data.
      AddHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      ' A one-row, two-column table puts the name label on the left and the combo on the right.
      Dim tbl = New TableLayoutPanel() With {
        .ColumnCount = 2,
        .RowCount = 1,
        .Height = combo.Height + 4,
        .Width = Global_Proc.UiAdjust(225),
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .AutoSize = True,
        .Dock = DockStyle.Fill
      }

      With tbl
        .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))

        .Controls.Add(lbl, 0, 0)
        .Controls.Add(combo, 1, 0)
      End With

      GH_Component.Menu_AppendCustomItem(menu, tbl)

      ' The picker starts red and is visible only while "Custom…" is chosen.
      Dim picker = New GH_ColourPicker() With {
        .BackColor = SystemColors.Window,
        .Padding = New Padding(Global_Proc.UiAdjust(10)),
        .Width = Global_Proc.UiAdjust(200),
        .Colour = Color.Red
      }

      ' Besides hiding the picker, its height is set to zero so it takes no room in the menu.
      picker.Hide()
      picker.Height = 0

      AddHandler picker.ColourChanged, AddressOf ColorPicker_ColorChanged
      picker.Font = menu.Font

      ' For a stored custom colour, the picker opens at that colour and at full height.
      If combo.SelectedIndex = 3 Then
        If selected IsNot Nothing Then
          picker.Colour = selected.Color.Value
        End If

        picker.Height = picker.DesiredHeight
        picker.Show()
      Else
        picker.Hide()
        picker.Height = 0
      End If

      ' Each control stores the other in its Tag, which lets the two handlers find their partner
      ' without fields.
      combo.Tag = picker
      picker.Tag = combo

      GH_Component.Menu_AppendCustomItem(menu, picker)
    End Sub

    ''' <summary>
    ''' Maps the combo index to a colour source. Index -1, and any index outside 0 to 3, falls back
    ''' to ColorFromLayer.
    ''' </summary>
    Private Shared Function ColorSource(cbox As ComboBox) As ItemColorSource
      Select Case cbox.SelectedIndex
        Case 0
          Return ItemColorSource.ColorFromLayer

        Case 1
          Return ItemColorSource.ColorFromParent

        Case 2
          Return ItemColorSource.ColorFromObject

        Case 3
          Return CType(4, ItemColorSource)

        Case Else
          Return ItemColorSource.ColorFromLayer
      End Select
    End Function

    ''' <summary>
    ''' A picker change replaces the persistent data with one value built from both controls.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim picker = TryCast(sender, GH_ColourPicker)
      Dim combo = TryCast(picker?.Tag, ComboBox)

      If picker IsNot Nothing AndAlso combo IsNot Nothing Then
        ' The undo record is made before the data is cleared, so undo can restore the previous
        ' value.
        RecordPersistentDataEvent("Set: " + NickName)
        PersistentData.Clear()
        PersistentData.Append(CType(ToDisplayColor(combo, picker), ItemDisplayColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Invokes the delegate held in the picker's Tag when that Tag is a ColourEventHandler; with
    ''' any other Tag it does nothing.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
      Dim picker = CType(sender, GH_ColourPicker)

      If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        Call CType(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub

    ''' <summary>
    ''' Shows or collapses the picker to match the choice, then rewrites the persistent data in the
    ''' same order as the picker handler.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo = CType(sender, ComboBox)
      Dim picker = CType(combo?.Tag, GH_ColourPicker)

      If combo IsNot Nothing AndAlso picker IsNot Nothing Then
        If ColorSource(combo) = CType(4, ItemColorSource) Then
          picker.Height = picker.DesiredHeight
          picker.Show()
        Else
          picker.Hide()
          picker.Height = 0
        End If

        RecordPersistentDataEvent("Set: " + NickName)
        PersistentData.Clear()
        PersistentData.Append(CType(ToDisplayColor(combo, picker), ItemDisplayColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Returns either the plain source or the picker colour wrapped as ItemDisplayColor.Value. For
    ''' example, index 1 gives ColorFromParent, and index 3 with a red picker gives that red as a
    ''' ModelColor.
    ''' </summary>
    Private Shared Function ToDisplayColor(combo As ComboBox, picker As GH_ColourPicker) As ItemDisplayColor.Value
      Dim src = ColorSource(combo)

      If src = CType(4, ItemColorSource) Then
        Return CType(picker.Colour, ModelColor)
      Else
        Return src
      End If
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' N.B. If we override this method, we prevent the standard manage parameter dialogue
    End Sub
#End Region

  End Class

  Public NotInheritable Class Param_ModelDisplayMode
    Inherits ModelContentParam(Of ModelDisplayMode)

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Display Mode", "Display Mode", "Contains a collection of display modes", "Params", "Rhino"))
    End Sub
#End Region

#Region "IGH_ComponentParameter"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{64539BD9-E33E-4CFF-91DC-4987E8040D48}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Places the parameter in the eighth exposure group as a dropdown entry.
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelDisplayMode_24x24
      End Get
    End Property
#End Region

#Region "Custom methods"
    Protected Overrides Function PreferredCast(data As Object) As ModelDisplayMode
      Return ModelDisplayMode.Cast(data)
    End Function

    ''' <summary>
    ''' Accepts a display mode name, with Wireframe's local name as the default. An unknown name
    ''' cancels at once instead of asking again.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelDisplayMode) As GH_GetterResult
      Dim gs = New GetString()
      gs.SetDefaultString(DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId).LocalName)
      gs.SetCommandPrompt(TypeName + " Name")
      gs.AcceptNothing(True)

      Dim gr = gs.Get()

      If gr = GetResult.String Then
        Dim desc = DisplayModeDescription.FindByName(gs.StringResult())

        If desc Is Nothing Then Return GH_GetterResult.cancel

        value = New ModelDisplayMode(desc.Id)
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Supplies a "Set Display Modes" menu item holding a multi-select list. It appears only when
    ''' the parameter has no sources and a Rhino document is active.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If SourceCount <> 0 OrElse ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim item = New ToolStripMenuItem(String.Format("Set {0}", "Display Modes"))
      Dim listBox = New ListBox() With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(150.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      ' This handler is attached before RefreshList runs; RefreshList detaches and reattaches it
      ' while filling the list.
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      GH_Component.Menu_AppendCustomItem(
        item.DropDown,
        listBox,
        Nothing,
        True,
        CInt(150.0F * GH_GraphicsUtil.UiScale),
        True
      )

      RefreshList(listBox)
      Return item
    End Function

    Private Sub RefreshList(listBox As ListBox)
      ' Detaching during the rebuild stops the clearing and reselecting below from each rewriting
      ' the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim ms = DisplayModeDescription.GetDisplayModes()

      For Each t In ms
        ' Only modes that allow object assignment are listed.
        If Not t.AllowObjectAssignment Then Continue For
        Dim m = New ModelDisplayMode(t.Id)
        m.PullReference(Nothing)
        listBox.Items.Add(m)
      Next

      ' Modes that SelectedContent returns from the listed items are reselected, so the list opens
      ' showing the current values.
      For Each mode In SelectedContent(listBox.Items.OfType(Of ModelDisplayMode)())
        listBox.SelectedItems.Add(mode)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' The persistent data becomes exactly the selected modes; an empty selection leaves it empty.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)

      If listBox IsNot Nothing Then
        RecordPersistentDataEvent("Set: " + NickName)
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelDisplayMode)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' The document's reference table is cleared before the solution expires, and this step is
        ' skipped when no document is found.
        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' N.B. If we override this method, we prevent the standard item picker interface
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' N.B. If we override this method, we prevent the standard multiple item picker interface
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' N.B. If we override this method, we prevent the standard manage parameter dialogue
    End Sub
#End Region
  End Class
End Namespace
#End If
