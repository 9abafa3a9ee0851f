' Holds object display colours, each either a source such as layer, parent or material, or an
' explicit colour. Values come from a command-line prompt that accepts an option, an "r,g,b" or
' "r,g,b,a" byte list, or a known colour name. They can also come from the context menu, where a
' combo box picks the source and a colour picker, shown only for Custom, supplies the explicit
' colour. The combo and picker reach each other through their Tag properties, and both change
' handlers rebuild a single persistent value from the two controls through ToDisplayColor.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.GH_DocumentObject
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.PlugIns

Namespace Grasshopper.Rhinoceros.Display.Params
<ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
<ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
<ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
<ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
Public NotInheritable Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of ObjectDisplayColor)

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New System.Guid("{3653CF51-4FA3-473B-B742-746C59A33796}")
        End Get
    End Property

    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Object Display Colour", "Display Colour", "Contains a collection of object display colours", "Rhino", "Objects"))
    End Sub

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

    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplayColor
        Return ObjectDisplayColor.Cast(data)
    End Function

    ''' <summary>
    ''' Without an active document the prompt is cancelled before anything is asked.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDisplayColor) As GH_GetterResult
        If Instances.ActiveRhinoDoc Is Nothing Then
            Return GH_GetterResult.cancel
        End If

        ' The loop prompts again after an unreadable string. It exits only on an option, a valid
        ' colour or any other result, which cancels.
        While True
            Dim gs = New GetString()

            gs.SetCommandPrompt($"{TypeName} Name")

            ' These options set a colour source directly and carry no colour of their own.
            Dim byLayerOption = gs.AddOption("ByLayer")
            Dim byParentOption = gs.AddOption("ByParent")
            Dim byMaterialOption = gs.AddOption("ByMaterial")

            Select Case gs.Get()
                Case GetResult.Option
                    Select Case gs.OptionIndex
                        Case byLayerOption
                            value = ObjectDisplayColor.Value.ByLayer
                            Return GH_GetterResult.success

                        Case byParentOption
                            value = ObjectDisplayColor.Value.ByParent
                            Return GH_GetterResult.success

                        Case byMaterialOption
                            value = ObjectDisplayColor.Value.ByMaterial
                            Return GH_GetterResult.success
                    End Select

                Case GetResult.String
                    ' Splits on commas and drops empty entries. "10,20,30" gives three parts and
                    ' an opaque colour, while "10,20,30,128" gives four. "300,0,0" fails
                    ' Byte.TryParse and falls through to the name lookup.
                    Dim rgbParts = gs.StringResult.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

                    ' Alpha starts at Byte.MaxValue (255), so a three-part entry is fully opaque.
                    Dim r, g, b As Byte, a As Byte = Byte.MaxValue

                    If rgbParts.Length = 3 AndAlso Byte.TryParse(rgbParts(0), r) AndAlso Byte.TryParse(rgbParts(1), g) AndAlso Byte.TryParse(rgbParts(2), b) Then
                        value = New ObjectDisplayColor(CType(ModelColor.FromArgb(r, g, b), ObjectDisplayColor.Value))
                        Return GH_GetterResult.success
                    ElseIf rgbParts.Length = 4 AndAlso Byte.TryParse(rgbParts(0), r) AndAlso Byte.TryParse(rgbParts(1), g) AndAlso Byte.TryParse(rgbParts(2), b) AndAlso Byte.TryParse(rgbParts(3), a) Then
                        value = New ObjectDisplayColor(CType(ModelColor.FromArgb(a, r, g, b), ObjectDisplayColor.Value))
                        Return GH_GetterResult.success
                    End If

                    ' Names such as "Red" resolve to known colours. An unknown name yields a
                    ' colour whose IsKnownColor is False.
                    Dim colour = Color.FromName(gs.StringResult)

                    If colour.IsKnownColor Then
                        value = New ObjectDisplayColor(CType(CType(colour, ModelColor), ObjectDisplayColor.Value))
                        Return GH_GetterResult.success
                    End If

                    ' After this message, control leaves the Select and the loop asks again.
                    RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not a valid colour.")

                Case Else
                    Return GH_GetterResult.cancel
            End Select
        End While
    End Function

    ''' <summary>
    ''' Several colours cannot be entered at once on the command line, so this always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDisplayColor)) As GH_GetterResult
        Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        ' The controls are added only when no wires feed the parameter.
        If SourceCount = 0 Then
            Dim margin = New Padding(0, 0, 0, 0)

            Dim nameLabel = New Label() With {
                    .Font = menu.Font,
                    .ForeColor = menu.ForeColor,
                    .Margin = margin,
                    .Padding = margin,
                    .Text = Name,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft
                    }

            Dim combo = New ComboBox() With {
                    .DropDownStyle = ComboBoxStyle.DropDownList,
                    .Dock = DockStyle.Fill
                    }

            combo.Items.Add("By Layer")
            combo.Items.Add("By Parent")
            combo.Items.Add("By Material")
            combo.Items.Add("Custom…")

            ' Reads the first stored colour across all branches.
            Dim displayColor = PersistentData.AllData(True).OfType(Of ObjectDisplayColor)().FirstOrDefault()

            ' The combo is preselected only when exactly one value is held. Otherwise it starts
            ' with no selection, and the first pick replaces everything.
            If Me.PersistentData.Count = 1 Then
                Select Case displayColor?.Source
                    Case ObjectColorSource.ColorFromLayer
                        combo.SelectedIndex = 0

                    Case ObjectColorSource.ColorFromParent
                        combo.SelectedIndex = 1

                    Case ObjectColorSource.ColorFromMaterial
                        combo.SelectedIndex = 2

                    Case ObjectColorSource.ColorFromObject
                        combo.SelectedIndex = 3
                End Select
            Else
                combo.SelectedIndex = -1
            End If

            ' The handler is attached only after preselection, so setting SelectedIndex above does
            ' not write persistent data.
            AddHandler combo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

            ' A two-column table with equal percentage columns, holding the name label on the left
            ' and the combo on the right.
            Dim layout = New TableLayoutPanel() With {
                    .ColumnCount = 2,
                    .RowCount = 1,
                    .Height = combo.Height + 4,
                    .Width = UiAdjust(225),
                    .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                    .AutoSize = True,
                    .Dock = DockStyle.Fill
                    }

            layout.BackColor = SystemColors.Window
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))

            layout.Controls.Add(nameLabel, 0, 0)
            layout.Controls.Add(combo, 1, 0)

            GH_DocumentObject.Menu_AppendCustomItem(menu, layout)

            Dim colorPicker = New GH_ColourPicker() With {
                    .BackColor = SystemColors.Window,
                    .Padding = New Padding(UiAdjust(10)),
                    .Width = UiAdjust(200),
                    .Colour = Color.Red
                    }

            ' The picker is hidden and given zero height so it takes no room in the menu until
            ' Custom is chosen.
            colorPicker.Hide()
            colorPicker.Height = 0

            ' Set an event handler
            AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged

            ' Set the menu font
            colorPicker.Font = menu.Font

            ' With Custom selected, the picker shows the stored colour. Otherwise it keeps its
            ' initial red, which becomes the value if Custom is picked later.
            If combo.SelectedIndex = 3 Then
                If displayColor IsNot Nothing Then colorPicker.Colour = displayColor.Color.Value

                ' Show as a custom color
                colorPicker.Height = colorPicker.DesiredHeight
                colorPicker.Show()
            Else
                colorPicker.Hide()
                colorPicker.Height = 0
            End If

            ' The cross-links let each control's handler find its partner from the sender alone.
            combo.Tag = colorPicker
            colorPicker.Tag = combo

            GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)
        End If
    End Sub

    ''' <summary>
    ''' Maps combo positions 0 to 3 onto colour sources. An index of -1 (no selection) falls back to
    ''' ColorFromLayer.
    ''' </summary>
    Private Shared Function ColorSource(cbox As ComboBox) As ObjectColorSource
        Select Case cbox.SelectedIndex
            Case 0
                Return ObjectColorSource.ColorFromLayer

            Case 1
                Return ObjectColorSource.ColorFromParent

            Case 2
                Return ObjectColorSource.ColorFromMaterial

            Case 3
                Return ObjectColorSource.ColorFromObject
        End Select

        Return ObjectColorSource.ColorFromLayer
    End Function

    ''' <summary>
    ''' Replaces the data with one value built from both controls. Because the picker is visible
    ''' only while the combo shows Custom, the result is the picked explicit colour.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
        Dim picker = TryCast(sender, GH_ColourPicker)
        Dim combo = TryCast(picker?.Tag, ComboBox)

        If picker IsNot Nothing AndAlso combo IsNot Nothing Then
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.Append(ToDisplayColor(combo, picker))

            OnObjectChanged(GH_ObjectEventType.PersistentData)

            ExpireSolution(True)
        End If
    End Sub

    Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
        Dim picker = CType(sender, GH_ColourPicker)

        If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is ColourEventHandler Then
            CType(picker.Tag, ColourEventHandler).Invoke(picker, e)
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the picker to match the chosen source, then stores the new value. Choosing
    ''' Custom immediately stores the picker's current colour.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim combo = CType(sender, ComboBox)
        Dim picker = CType(combo?.Tag, GH_ColourPicker)

        If combo IsNot Nothing AndAlso picker IsNot Nothing Then
            If ColorSource(combo) = ObjectColorSource.ColorFromObject Then
                ' Show the custom color picker
                picker.Height = picker.DesiredHeight
                picker.Show()
            Else
                ' Hide the custom color picker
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
    ''' Custom yields the picker colour converted to ModelColor and then to
    ''' ObjectDisplayColor.Value. Every other source is returned as the source itself, relying on
    ''' its conversion to ObjectDisplayColor.Value.
    ''' </summary>
    Private Shared Function ToDisplayColor(combo As ComboBox, picker As GH_ColourPicker) As ObjectDisplayColor.Value
        Dim source = ColorSource(combo)

        If source = ObjectColorSource.ColorFromObject Then
            Return CType(CType(picker.Colour, ModelColor), ObjectDisplayColor.Value)
        Else
            Return source
        End If
    End Function

    ''' <summary>
    ''' This empty override drops the base collection-management menu item; only the combo and
    ''' picker are offered.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
End Class
End Namespace
