' Defines a hidden Grasshopper parameter holding object print colours, where each value is either
' a source (by layer, by parent, by display) or a custom colour. Values come from casting through
' ObjectDraftingColor.Cast, from a command-line prompt that takes an option, an R,G,B[,A] list or
' a known colour name, or from a context-menu combo box with a colour picker. The combo box and
' picker are linked through their Tag properties so each change handler can rebuild the single
' persistent value from both. Combo item order must match the index mapping in ColorSource and in
' the preselection code.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting.Params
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
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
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
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingColor) As GH_GetterResult

      ' Cancels immediately when there is no active Rhino document.
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      ' Repeats until input yields a colour; text that parses as nothing prints a message and asks
      ' again, and Escape or an empty result reaches Case Else and cancels.
      While True
        Dim getString As New Rhino.Input.Custom.GetString
        getString.SetCommandPrompt($"{TypeName} Name")
        Dim byLayerOption = getString.AddOption("ByLayer")
        Dim byParentOption = getString.AddOption("ByParent")
        Dim byDisplayOption = getString.AddOption("ByDisplay")

        Select Case getString.Get()
          Case Rhino.Input.GetResult.Option
            ' An option index that matches none of the three leaves this Select without returning,
            ' so the loop prompts again.
            Select Case getString.OptionIndex()
              Case byLayerOption
                value = CType(ObjectDraftingColor.Value.ByLayer, ObjectDraftingColor)
                Return GH_GetterResult.success

              Case byParentOption
                value = CType(ObjectDraftingColor.Value.ByParent, ObjectDraftingColor)
                Return GH_GetterResult.success

              Case byDisplayOption
                value = CType(ObjectDraftingColor.Value.ByDisplay, ObjectDraftingColor)
                Return GH_GetterResult.success

            End Select

          Case Rhino.Input.GetResult.String
            ' Empty entries are dropped, so "255,,0,0" still gives three parts. Byte.TryParse
            ' tolerates surrounding spaces, so "255, 0, 0" also parses.
            Dim components = getString.StringResult.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim red As Byte
            Dim green As Byte
            Dim blue As Byte
            ' Opaque unless a fourth component is given.
            Dim alpha As Byte = 255

            ' Each part must parse as 0 to 255; "300,0,0" fails here and falls through to the
            ' colour name lookup.
            If components.Length = 3 AndAlso
               Byte.TryParse(components(0), red) AndAlso
               Byte.TryParse(components(1), green) AndAlso
               Byte.TryParse(components(2), blue) Then
              value = New ObjectDraftingColor(ModelColor.FromArgb(red, green, blue))
              Return GH_GetterResult.success

            ElseIf components.Length = 4 AndAlso
                   Byte.TryParse(components(0), red) AndAlso
                   Byte.TryParse(components(1), green) AndAlso
                   Byte.TryParse(components(2), blue) AndAlso
                   Byte.TryParse(components(3), alpha) Then
              ' Input order is R,G,B,A but FromArgb takes alpha first, so "255,128,0,64" gives red
              ' 255, green 128, blue 0, alpha 64.
              value = New ObjectDraftingColor(ModelColor.FromArgb(alpha, red, green, blue))
              Return GH_GetterResult.success

            Else
              Dim text = getString.StringResult
              ' Any text that is not a valid number list is tried as a colour name; only known
              ' colours are accepted.
              Dim color = Drawing.Color.FromName(text)

              If color.IsKnownColor Then
                value = New ObjectDraftingColor(CType(color, ModelColor))
                Return GH_GetterResult.success
              End If
            End If

            Rhino.RhinoApp.WriteLine($"{TypeName} '{getString.StringResult()}' is not a valid colour.")

          Case Else
            Return GH_GetterResult.cancel

        End Select
      End While

      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Prompting for several values is not offered.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The default Set One item is removed; the menu offers the combo box instead.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As Windows.Forms.ToolStripDropDown)

    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
      ' The editor is only added while nothing is wired in, since wired data overrides persistent
      ' data.
      If SourceCount = 0 Then
        Dim padding = New Windows.Forms.Padding(0, 0, 0, 0)

        Dim labelCaption = New Windows.Forms.Label
        labelCaption.Font = menu.Font
        labelCaption.ForeColor = menu.ForeColor
        labelCaption.Margin = padding
        labelCaption.Padding = padding
        labelCaption.Text = "Drafting Colour"
        labelCaption.Dock = Windows.Forms.DockStyle.Fill
        labelCaption.TextAlign = Drawing.ContentAlignment.MiddleLeft

        Dim comboBox = New Windows.Forms.ComboBox
        comboBox.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList
        comboBox.Dock = Windows.Forms.DockStyle.Fill
        ' Item order fixes the indexes 0 to 3 that ColorSource and the preselection below rely on.
        comboBox.Items.Add("By Layer")
        comboBox.Items.Add("By Parent")
        comboBox.Items.Add("By Display")
        comboBox.Items.Add("Custom…")

        ' AllData(True) skips empty entries; the first ObjectDraftingColor found drives the
        ' initial display.
        Dim storedColor = PersistentData.AllData(True).OfType(Of ObjectDraftingColor).FirstOrDefault
        ' With zero or several stored values no single choice applies, so nothing is preselected.
        If PersistentData.Count = 1 Then
          ' A value of another type leaves storedColor Nothing. No case matches and the index stays at
          ' -1.
          Select Case storedColor?.Source
            Case ObjectPlotColorSource.PlotColorFromLayer
              comboBox.SelectedIndex = 0
            Case ObjectPlotColorSource.PlotColorFromParent
              comboBox.SelectedIndex = 1
            Case ObjectPlotColorSource.PlotColorFromDisplay
              comboBox.SelectedIndex = 2
            Case ObjectPlotColorSource.PlotColorFromObject
              comboBox.SelectedIndex = 3
          End Select
        Else
          comboBox.SelectedIndex = -1
        End If
        ' Attached only after the initial index is set, so preselecting does not write persistent
        ' data.
        AddHandler comboBox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

        Dim layoutPanel = New Windows.Forms.TableLayoutPanel
        With layoutPanel
          .BackColor = Drawing.SystemColors.Window
          .ColumnCount = 2
          .RowCount = 1
          ' Two equal percentage columns split the row evenly between caption and combo box.
          .ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 0.5F))
          .ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 0.5F))
          .Height = comboBox.Height + 4
          .Width = Global_Proc.UiAdjust(225)
          .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
          .AutoSize = True
          .Dock = Windows.Forms.DockStyle.Fill
          .Controls.Add(labelCaption, 0, 0)
          .Controls.Add(comboBox, 1, 0)
        End With

        GH_DocumentObject.Menu_AppendCustomItem(menu, layoutPanel)

        Dim colorPicker = New GH_ColourPicker
        With colorPicker
          .BackColor = Drawing.SystemColors.Window
          .Padding = New Windows.Forms.Padding(Global_Proc.UiAdjust(10))
          .Width = Global_Proc.UiAdjust(200)
          ' Red is the fallback colour shown when no custom colour is stored.
          .Colour = Drawing.Color.Red
          .Hide()
          .Height = 0
          ' ColourChanged fires before the Tag links below are set, so setting Colour during this
          ' setup finds no combo box in the handler and writes nothing.
          AddHandler .ColourChanged, AddressOf ColorPicker_ColorChanged
          .Font = menu.Font
        End With

        ' Only the Custom entry shows the picker, loaded with the stored colour; otherwise it
        ' stays hidden with zero height so it takes no menu space.
        If comboBox.SelectedIndex = 3 Then
          If storedColor IsNot Nothing Then colorPicker.Colour = CType(storedColor.Color.Value, Drawing.Color)
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If

        ' Each control holds the other so the handlers of either can read both.
        comboBox.Tag = colorPicker
        colorPicker.Tag = comboBox

        GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)
      End If
    End Sub
    ''' <summary>
    ''' Maps combo indexes 0 to 3 onto plot colour sources; -1 (no selection) or any other index
    ''' falls back to by layer.
    ''' </summary>
    Private Shared Function ColorSource(cbox As Windows.Forms.ComboBox) As ObjectPlotColorSource
      Select Case cbox.SelectedIndex
        Case 0
          Return Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
        Case 1
          Return Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent
        Case 2
          Return Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
        Case 3
          Return Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject
        Case Else
          Return Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
      End Select
    End Function
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim colorPicker = TryCast(sender, GH_ColourPicker)
      Dim comboBox = TryCast(colorPicker?.Tag, Windows.Forms.ComboBox)

      ' Records an undo step and replaces all persistent data with the single value built from
      ' both controls.
      If colorPicker IsNot Nothing AndAlso comboBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.Append(CType(ToDraftingColor(comboBox, colorPicker), ObjectDraftingColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        ExpireSolution(True)
      End If
    End Sub
    Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
      Dim picker = DirectCast(sender, GH_ColourPicker)
      If (picker.Tag IsNot Nothing) AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub
    ''' <summary>
    ''' Shows or hides the picker to match the choice, then stores the new value right away;
    ''' choosing Custom stores the picker's current colour, Red if nothing else was loaded.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo = DirectCast(sender, Windows.Forms.ComboBox)
      Dim colorPicker = DirectCast(combo?.Tag, GH_ColourPicker)

      If combo IsNot Nothing AndAlso colorPicker IsNot Nothing Then
        If ColorSource(combo) = ObjectPlotColorSource.PlotColorFromObject Then
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If

        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()

        ' For example, picking "By Display" (index 2) stores the PlotColorFromDisplay source as
        ' the only value.
        PersistentData.Append(CType(ToDraftingColor(combo, colorPicker), ObjectDraftingColor))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' A custom choice converts the picker colour to ModelColor and then to a value; any other
    ''' choice converts the source enum itself.
    ''' </summary>
    Private Shared Function ToDraftingColor(combo As Windows.Forms.ComboBox, picker As GH_ColourPicker) As ObjectDraftingColor.Value
      Dim plotColorSource = ColorSource(combo)

      If plotColorSource = ObjectPlotColorSource.PlotColorFromObject Then
        Return CType(CType(picker.Colour, ModelColor), ObjectDraftingColor.Value)
      Else
        Return CType(plotColorSource, ObjectDraftingColor.Value)
      End If
    End Function
    ''' <summary>
    ''' Left empty, so the menu gets no collection management entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub
  End Class
End Namespace
