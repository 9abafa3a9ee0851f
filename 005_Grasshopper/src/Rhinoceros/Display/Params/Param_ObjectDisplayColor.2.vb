' A hidden Grasshopper parameter holding object display colours. Each value is either a colour
' source (by layer, parent or material) or a custom ARGB colour. The Rhino prompt reads a source
' option, a comma-separated list of bytes or a known colour name. The context menu instead offers
' a combo box of the four sources, plus a colour picker for the custom choice. The combo box and
' picker reference each other through their Tag properties, and every change from either rewrites
' the persistent data as a single value via ToDisplayColor and expires the solution.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports WinForms = System.Windows.Forms
Imports DC = System.Drawing
Imports System.Drawing
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  Public NotInheritable Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of ObjectDisplayColor)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3653CF51-4FA3-473B-B742-746C59A33796}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayColor_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Colour", "Display Colour", "Contains a collection of object display colours", "Rhino", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplayColor
      Return ObjectDisplayColor.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDisplayColor) As GH_GetterResult

      If (ActiveRhinoDoc Is Nothing) Then
        Return GH_GetterResult.cancel
      End If

      ' Loops until a valid source or colour is given. An invalid string prints a message and
      ' prompts again, while an escape or any other result ends with cancel.
      While True

        Dim gc = New GetString()
        gc.SetCommandPrompt($"{TypeName} Name")

        Dim byLayer = gc.AddOption("ByLayer")
        Dim byParent = gc.AddOption("ByParent")
        Dim byMaterial = gc.AddOption("ByMaterial")

        Dim res = gc.Get()
        Select Case res
          Case GetResult.Option
            ' An option index matching none of the three added options falls out of the Select and
            ' prompts again.
            Dim index = gc.OptionIndex()
            If (index = byLayer) Then
              value = ObjectDisplayColor.Value.ByLayer
              Return GH_GetterResult.success
            ElseIf (index = byParent) Then
              value = ObjectDisplayColor.Value.ByParent
              Return GH_GetterResult.success
            ElseIf (index = byMaterial) Then
              value = ObjectDisplayColor.Value.ByMaterial
              Return GH_GetterResult.success
            End If
          Case GetResult.String

            ' Empty entries are dropped, so "255,,0,0" yields three parts and parses as opaque
            ' red; byte parsing rejects values above 255, such as "300,0,0".
            Dim str = gc.StringResult().Split(","c, StringSplitOptions.RemoveEmptyEntries)
            Dim r As Byte, g As Byte, b As Byte
            ' Alpha defaults to fully opaque for the three-part form.
            Dim a As Byte = 255

            If (str.Length = 3 AndAlso Byte.TryParse(str(0), r) AndAlso Byte.TryParse(str(1), g) AndAlso Byte.TryParse(str(2), b)) Then
              value = New ObjectDisplayColor(CType(ModelColor.FromArgb(r, g, b), ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If

            ' Four parts are read with alpha first, so "128,255,0,0" gives half-transparent red.
            If (str.Length = 4 AndAlso Byte.TryParse(str(0), a) AndAlso Byte.TryParse(str(1), r) AndAlso Byte.TryParse(str(2), g) AndAlso Byte.TryParse(str(3), b)) Then
              value = New ObjectDisplayColor(CType(ModelColor.FromArgb(a, r, g, b), ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If

            ' Otherwise the whole text is tried as a system colour name such as "Red"; an unknown
            ' name yields a colour that is not known and is rejected.
            Dim col = Color.FromName(gc.StringResult())
            If (col.IsKnownColor) Then
              value = New ObjectDisplayColor(CType(CType(col, ModelColor), ObjectDisplayColor.Value))
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine($"{TypeName} '{gc.StringResult()}' is not a valid colour.")
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Several values cannot be entered at the prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The single-value prompt menu item is suppressed; the combo box and picker below take its
    ''' place.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As WinForms.ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As WinForms.ToolStripDropDown)
      ' The editors are added only when nothing is wired into the parameter.
      If SourceCount = 0 Then
        '' Create a label and combobox with the name of the parameter here
        Dim padding As New Padding(14, 0, 0, 0)
        Dim paramLabel As New System.Windows.Forms.Label() With {
           .Font = menu.Font,
           .ForeColor = menu.ForeColor,
           .Margin = padding,
           .Padding = padding,
           .Text = Name,
           .Dock = DockStyle.Fill,
           .TextAlign = DC.ContentAlignment.MiddleLeft
       }

        ' The item order 0 to 3 must stay in step with ColorSource and with the preselection
        ' below.
        Dim box As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        box.Margin = New Padding(0, 0, 10, 0)

        With box.Items
          .Add("By Layer")
          .Add("By Parent")
          .Add("By Material")
          .Add("Custom…")
        End With

        ' The combo box is preselected only when exactly one item is stored. With none or several
        ' it starts blank, and a null firstValue sets no index because each comparison yields
        ' Nothing.
        Dim firstValue = PersistentData.AllData(True).OfType(Of ObjectDisplayColor)().FirstOrDefault()
        If (PersistentData.Count = 1) Then
          If (firstValue?.Source = ObjectColorSource.ColorFromLayer) Then
            box.SelectedIndex = 0
          ElseIf (firstValue?.Source = ObjectColorSource.ColorFromParent) Then
            box.SelectedIndex = 1
          ElseIf (firstValue?.Source = ObjectColorSource.ColorFromMaterial) Then
            box.SelectedIndex = 2
          ElseIf (firstValue?.Source = ObjectColorSource.ColorFromObject) Then
            box.SelectedIndex = 3
          End If
        Else
          box.SelectedIndex = -1
        End If
        Dim combo = box

        ' The handler is attached after the preselection, so setting SelectedIndex above does not
        ' write persistent data.
        AddHandler box.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

        ' create a 1x2 TableLayoutPanel
        Dim tlp = New TableLayoutPanel() With {.ColumnCount = 2, .RowCount = 1}
        tlp.Height = combo.Height + 4
        tlp.Width = Global_Proc.UiAdjust(225)
        Dim innerLayout = tlp
        With innerLayout
          .AutoSizeMode = AutoSizeMode.GrowAndShrink
          .AutoSize = True
          .Dock = DockStyle.Fill
          .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
          .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
          .Controls.Add(paramLabel, 0, 0)
          .Controls.Add(combo, 1, 0)
        End With

        Menu_AppendCustomItem(menu, innerLayout)

        ' The picker starts red and collapsed to zero height. It takes space only when Custom is
        ' chosen, and then shows the stored colour if there is one.
        Dim picker = New GH_ColourPicker()
        picker.BackColor = SystemColors.Window
        picker.Padding = New Padding(Global_Proc.UiAdjust(10))
        picker.Width = Global_Proc.UiAdjust(200)
        picker.Colour = Color.Red

        picker.Hide()
        picker.Height = 0

        AddHandler picker.ColourChanged, AddressOf ColorPicker_ColorChanged
        picker.Font = menu.Font

        If (combo.SelectedIndex = 3) Then
          If (firstValue IsNot Nothing) Then
            picker.Colour = CType(firstValue.Color.Value, Color)
          End If

          picker.Height = picker.DesiredHeight
          picker.Show()
        Else
          picker.Hide()
          picker.Height = 0
        End If

        ' These cross-links let each event handler reach the other control from its sender alone.
        combo.Tag = picker
        picker.Tag = combo
        Menu_AppendCustomItem(menu, picker)

      End If
    End Sub

    ''' <summary>
    ''' Maps combo indices to sources; no selection (-1) or any other index falls back to by-layer.
    ''' </summary>
    Private Shared Function ColorSource(cbox As ComboBox) As ObjectColorSource
      Select Case (cbox.SelectedIndex)
        Case 0
          Return ObjectColorSource.ColorFromLayer
        Case 1
          Return ObjectColorSource.ColorFromParent
        Case 2
          Return ObjectColorSource.ColorFromMaterial
        Case 3
          Return ObjectColorSource.ColorFromObject
        Case Else
          Return ObjectColorSource.ColorFromLayer
      End Select
    End Function

    ''' <summary>
    ''' Each colour change replaces the persistent data with one value built from the combo box's
    ''' current choice and the picker.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim picker = TryCast(sender, GH_ColourPicker)
      Dim combo = TryCast(picker?.Tag, ComboBox)
      If (picker IsNot Nothing AndAlso combo IsNot Nothing) Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.Append(ToDisplayColor(combo, picker))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Forwards picker events to a colour handler stored in the picker's Tag, doing nothing when
    ''' the Tag holds anything else.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Dim picker = DirectCast(sender, GH_ColourPicker)
      If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub

    ''' <summary>
    ''' Switching to Custom expands the picker and immediately stores its current colour; any other
    ''' choice collapses it and stores just the source.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo = DirectCast(sender, ComboBox)
      Dim picker = DirectCast(combo?.Tag, GH_ColourPicker)
      If combo IsNot Nothing AndAlso picker IsNot Nothing Then
        If (ColorSource(combo) = ObjectColorSource.ColorFromObject) Then
          picker.Height = picker.DesiredHeight
          picker.Show()
        Else
          picker.Hide()
          picker.Height = 0
        End If

        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.Append(ToDisplayColor(combo, picker))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Only the custom source uses the picker's colour. The other three sources are converted
    ''' directly, so the picker's colour is ignored for them.
    ''' </summary>
    Private Shared Function ToDisplayColor(combo As ComboBox, picker As GH_ColourPicker) As ObjectDisplayColor.Value
      Dim source = ColorSource(combo)
      If (source = ObjectColorSource.ColorFromObject) Then
        Return CType(CType(picker.Colour, ModelColor), ObjectDisplayColor.Value)
      End If
      Return CType(source, ObjectDisplayColor.Value)
    End Function

    ''' <summary>
    ''' Suppresses the collection-management menu item.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As WinForms.ToolStripDropDown)

    End Sub

  End Class

End Namespace
