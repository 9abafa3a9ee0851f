' Holds object print colours as a persistent parameter, where each value pairs a colour source
' (layer, parent, display or object) with a colour that only the object source uses. Values are
' set in three ways: a Rhino command-line prompt, a context menu with a source combo box and a
' colour picker, and a collection editor that edits explicit colours as GH_Colour items. The
' comboBoxSource field is shared state: the combo box handler and the collection editor write it,
' while the menu builder and the picker handler read it. Each menu or editor edit records an undo
' event, replaces PersistentData, raises the change event and expires the solution, in that order.
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Rhinoceros.Drafting.Params

    ''' <summary>
    ''' Represents a Rhino object draft colour parameter.
    ''' </summary>
    Public Class Param_ObjectDraftingColor
        Inherits GH_PersistentParam(Of GH_ObjectDraftingColor)


#Region " Component Object "

        ''' <summary>
        ''' Gets the unique ID for this parameter.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{3E972AA1-906F-4957-9E1F-956CB1429030}")
            End Get
        End Property

        ''' <summary>
        ''' Gets the exposure of this parameter.
        ''' This parameter is hidden.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

#End Region

#Region " Component Icon "

        ''' <summary>
        ''' Provides an Icon for the component.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DraftingColour_24x24
            End Get
        End Property

#End Region

#Region " Component Constructor "

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_ObjectDraftingColor" /> class.
        ''' </summary>
        Sub New()
            MyBase.New(New GH_InstanceDescription("Object Print Colour", "Print Colour", "Contains a collection of object print colours", "Rhino", "Objects"))
            ' The picker starts collapsed to match the initial comboBoxSource of
            ' PlotColorFromLayer. The field initializer has already run at this point, so
            ' colorPicker exists.
            colorPicker.Hide()
            colorPicker.Height = 0
        End Sub

#End Region

#Region " Optional Functions "

        ''' <summary>
        ''' Cast an object to a <see cref="GH_ObjectDraftingColor" /> instance.
        ''' </summary>
        ''' <param name="data">Data to cast.</param>
        ''' <returns>New object drafting colour instance on success, Nothing on error.</returns>
        Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingColor
            ' Only data that is a GH_ObjectDraftingColor.Attributes instance reaches the type's
            ' conversion as a real value; for any other data, TryCast yields Nothing before the
            ' conversion.
            Return CType(TryCast(data, GH_ObjectDraftingColor.Attributes), GH_ObjectDraftingColor)
        End Function

#End Region

#Region " Input Methods "

        ''' <summary>
        ''' This method will be called whenever the user requests a Graphical User Interface component
        ''' from the menu. For most parameters this will be a value field. For some complex data types
        ''' this can be a dedicated UI component.
        ''' </summary>
        ''' <param name="value">Value to be modified.</param>
        ''' <returns></returns>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingColor) As GH_GetterResult
            ' Without an active Rhino document, no prompt is shown, which matches
            ' Menu_AppendPromptOne hiding the menu item in the same case.
            If (Instances.ActiveRhinoDoc Is Nothing) Then Return GH_GetterResult.cancel
            Dim method As GH_GetterResult = GH_GetterResult.cancel
            Dim stringGetter As GetString = Nothing
            Dim ByLayerOption As Integer = Nothing
            Dim ByParentOption As Integer = Nothing
            Dim ByDisplayOption As Integer = Nothing

            ' A new getter is built on each pass, so the prompt repeats after invalid text until a
            ' value is accepted or the user cancels.
            Do
                stringGetter = New GetString()
                stringGetter.SetCommandPrompt($"{TypeName} Name")
                ByLayerOption = stringGetter.AddOption("ByLayer")
                ByParentOption = stringGetter.AddOption("ByParent")
                ByDisplayOption = stringGetter.AddOption("ByDisplay")
                Dim result As GetResult = stringGetter.Get()

                Select Case (result)
                    Case GetResult.Option
                        Dim optionIndex As Integer = stringGetter.OptionIndex()

                        If (optionIndex = ByLayerOption) Then
                            ' The ByRef value is replaced with a new instance converted from the
                            ' source enum, not modified in place.
                            value = CType(ObjectPlotColorSource.PlotColorFromLayer, GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        ElseIf (optionIndex = ByParentOption) Then
                            value = CType(ObjectPlotColorSource.PlotColorFromParent, GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        ElseIf (optionIndex = ByDisplayOption) Then
                            value = CType(ObjectPlotColorSource.PlotColorFromDisplay, GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        End If

                    Case GetResult.String
                        ' Empty entries are dropped, so "10,,20,30" counts as three parts.
                        ' Byte.TryParse with default styles allows surrounding spaces, so "255,
                        ' 128, 0" gives an opaque colour. "300,0,0" fails because 300 exceeds a
                        ' byte, and it falls through to the name lookup.
                        Dim text As String() = stringGetter.StringResult().Split({","c}, StringSplitOptions.RemoveEmptyEntries)

                        Dim red As Byte = 0
                        Dim green As Byte = 0
                        Dim blue As Byte = 0
                        ' Alpha defaults to opaque, but only the four-part form reads it. For
                        ' example, "255,128,0,64" gives alpha 64 with red 255, green 128 and blue
                        ' 0.
                        Dim alpha As Byte = 255

                        If (text.Length = 3) AndAlso ((Byte.TryParse(text(0), red)) AndAlso (Byte.TryParse(text(1), green)) AndAlso (Byte.TryParse(text(2), blue))) Then
                            value = CType(Color.FromArgb(red, green, blue), GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        ElseIf (text.Length = 4) AndAlso ((Byte.TryParse(text(0), red)) AndAlso (Byte.TryParse(text(1), green)) AndAlso (Byte.TryParse(text(2), blue)) AndAlso (Byte.TryParse(text(3), alpha))) Then
                            value = CType(Color.FromArgb(alpha, red, green, blue), GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        End If

                        ' The whole raw string is used as a colour name. An unrecognised name
                        ' yields a colour whose IsKnownColor is False, so it is rejected below.
                        Dim colour As Color = Color.FromName(stringGetter.StringResult())

                        If (colour.IsKnownColor) Then
                            value = CType(colour, GH_ObjectDraftingColor)
                            method = GH_GetterResult.success
                            Exit Do
                        End If

                        ' After this message, the loop prompts again instead of returning.
                        Rhino.RhinoApp.WriteLine($"{TypeName} '{stringGetter.StringResult()}' is not a valid colour.")
                    ' Any other result, such as a cancel, leaves the loop with method still set to
                    ' cancel, so value is unchanged.
                    Case Else
                        Exit Do

                End Select
            Loop

            Return method
        End Function

        ''' <summary>
        ''' This method will be called whenever the user requests a Graphical User Interface component
        ''' from the menu. For most parameters this will be a value field. For some complex data types
        ''' this can be a dedicated UI component.
        ''' </summary>
        ''' <param name="values">Values to be modified.</param>
        ''' <returns></returns>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingColor)) As GH_GetterResult
            ' Prompting for several values at once is not supported, so this always reports
            ' cancel.
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ObjectDraftingColor)) As Boolean

            Dim docEditor As GH_DocumentEditor = Instances.DocumentEditor
            If (docEditor Is Nothing) Then Return False

            ' White is the value the editor gives to newly added items.
            Dim defaultColour As New GH_Colour(Color.FromArgb(255, 255, 255))

            Dim listData As New GH_Structure(Of GH_Colour)

            Dim colour As Color = Color.FromArgb(255, 255, 255)

            ' Only entries whose source is PlotColorFromObject are passed to the editor. Entries
            ' with layer, parent or display sources are not shown, and an OK replaces all
            ' persistent data, so they do not remain after it. If persistent data holds only such
            ' entries, the editor opens empty.
            If (PersistentData.Count > 0) Then

                For Each branch As List(Of GH_ObjectDraftingColor) In PersistentData.Branches

                    For Each Item As GH_ObjectDraftingColor In branch

                        If (Item.Source = ObjectPlotColorSource.PlotColorFromObject) Then
                            listData.Append(New GH_Colour(Item.Value))
                        End If
                    Next

                Next

            Else
                ' With no persistent data, the editor starts with a single white item.
                listData.Append(New GH_Colour(Color.FromArgb(255, 255, 255)))
            End If

            ' The editor is shown non-modally and registered with the form manager. Canvas
            ' modifiers stay disabled until every exit path below turns them back on.
            Dim editor As New GH_PersistentDataEditor()
            editor.SetData(listData, defaultColour)
            GH_WindowsFormUtil.CenterFormOnCursor(editor, True)
            editor.Show(docEditor)
            docEditor.FormShepard.RegisterForm(editor)
            docEditor.Canvas.ModifiersEnabled = False

            ' This polls the editor's DialogResult and pumps messages with DoEvents while it is
            ' None. That keeps the editor responsive while this method blocks until the editor is
            ' closed.
            Do
                Select Case editor.DialogResult
                    Case DialogResult.None
                        Application.DoEvents()
                        Continue Do
                    Case DialogResult.OK
                        values.Clear()
                        Dim editedData As GH_Structure(Of GH_Colour) = editor.GetData(Of GH_Colour)()

                        Dim colours As New GH_Structure(Of GH_ObjectDraftingColor)

                        For Each branch As List(Of GH_Colour) In editedData.Branches

                            For Each item As GH_Colour In branch
                                ' Every edited colour becomes an explicit object-sourced value,
                                ' whatever sources the data held before.
                                colours.Append(New GH_ObjectDraftingColor(New GH_ObjectDraftingColor.Attributes With {.Source = ObjectPlotColorSource.PlotColorFromObject, .Value = item.Value}))
                            Next

                        Next

                        values.MergeStructure(colours)

                        docEditor.FormShepard.UnregisterForm(editor)
                        editor.Close()
                        docEditor.Canvas.ModifiersEnabled = True


                        ' Switching the shared source to object makes the next context menu show
                        ' the colour picker, which matches the data just stored.
                        comboBoxSource = ObjectPlotColorSource.PlotColorFromObject

                        ' The undo record is taken before the data is cleared, so undo restores
                        ' the previous values.
                        RecordPersistentDataEvent($"Set: {NickName}")
                        PersistentData.Clear()
                        PersistentData.AppendRange(values)
                        OnObjectChanged(GH_ObjectEventType.PersistentData)
                        ExpireSolution(True)

                        Return True

                    Case Else

                        docEditor.FormShepard.UnregisterForm(editor)
                        editor.Close()
                        docEditor.Canvas.ModifiersEnabled = True

                        ' On cancel or any other close, neither values nor the persistent data are
                        ' touched.
                        Return False

                End Select
            Loop While True

        End Function

        ''' <summary>
        ''' Appends a menu item for manual input to the menu.
        ''' <para>This method manually creates an item that looks exactly like the default
        ''' <see cref="PromptOne(String, ByRef GH_ObjectDraftingColor)" /> menu. While it is generally preferred to call, you have to call the prompt method when a user has
        ''' clicked the menu item, sometimes this might not be practical and you are forced to add your
        ''' own menu items.</para>
        ''' <para>In this case, you need to make sure that your menu item attributes are set up to
        ''' display the exact same context menu as the prompt function would generate.</para>
        ''' </summary>
        ''' <param name="menu">Menu to append to.</param>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
            ' With no active document, the single-value prompt item is omitted, because
            ' Prompt_Singular would cancel immediately.
            If (Instances.ActiveRhinoDoc Is Nothing) Then Return
            MyBase.Menu_AppendPromptOne(menu)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            ' The custom source controls appear only when no wires feed this parameter, since
            ' wired data would override the persistent values.
            If (SourceCount = 0) Then
                Dim sourceLabel = New Label()
                sourceLabel.Font = menu.Font
                sourceLabel.ForeColor = menu.ForeColor
                Dim labelPadding As New Padding(0, 0, 0, 0)
                labelPadding = New Padding(14, 0, 0, 0)
                sourceLabel.Padding = labelPadding
                sourceLabel.Margin = labelPadding
                sourceLabel.Text = "Colour Source"
                sourceLabel.Dock = DockStyle.Fill
                sourceLabel.TextAlign = ContentAlignment.MiddleLeft

                Dim sourceComboBox = New ComboBox()
                sourceComboBox.DropDownStyle = ComboBoxStyle.DropDownList
                sourceComboBox.Dock = DockStyle.Fill
                sourceComboBox.Margin = New Padding(0, 0, 10, 0)
                sourceComboBox.Items.Add("By Layer")
                sourceComboBox.Items.Add("By Parent")
                sourceComboBox.Items.Add("By Display")
                sourceComboBox.Items.Add("Other")

                ' The combo reflects the stored source only when exactly one value exists, reading
                ' the first item of branch {0}. With zero or several values, it shows By Layer.
                If (PersistentData.Count = 1) Then

                    Select Case PersistentData(New GH_Path(0), 0).Source
                        Case ObjectPlotColorSource.PlotColorFromLayer : sourceComboBox.SelectedIndex = 0
                        Case ObjectPlotColorSource.PlotColorFromParent : sourceComboBox.SelectedIndex = 1
                        Case ObjectPlotColorSource.PlotColorFromDisplay : sourceComboBox.SelectedIndex = 2
                        Case ObjectPlotColorSource.PlotColorFromObject : sourceComboBox.SelectedIndex = 3
                    End Select

                Else
                    sourceComboBox.SelectedIndex = 0
                End If

                ' The handler is attached only after the initial SelectedIndex is set, so
                ' preparing the menu does not itself rewrite the persistent data.
                AddHandler sourceComboBox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

                Dim comboBoxTable = New TableLayoutPanel()
                comboBoxTable.ColumnCount = 2
                comboBoxTable.RowCount = 1
                comboBoxTable.Height = sourceComboBox.Height + 4
                ' The width is passed through UiAdjust so the panel scales with the interface
                ' scale.
                comboBoxTable.Width = Global_Proc.UiAdjust(200)
                comboBoxTable.AutoSizeMode = AutoSizeMode.GrowAndShrink
                comboBoxTable.AutoSize = True
                comboBoxTable.Dock = DockStyle.Fill
                comboBoxTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
                comboBoxTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
                comboBoxTable.Controls.Add(sourceLabel, 0, 0)
                comboBoxTable.Controls.Add(sourceComboBox, 1, 0)
                GH_DocumentObject.Menu_AppendCustomItem(menu, comboBoxTable)

                Dim doubleClickColor As Color = Color.FromArgb(255, 0, 0)

                If (PersistentData.Count > 0) Then

                    If (PersistentData(New GH_Path(0), 0).Source = ObjectPlotColorSource.PlotColorFromObject) Then
                        doubleClickColor = PersistentData(New GH_Path(0), 0).Value
                    End If

                End If

                colorPicker.Font = menu.Font

                ' Visibility follows the comboBoxSource field, not the stored data. A hidden
                ' picker is also given zero height so it takes no space in the menu.
                If (comboBoxSource = ObjectPlotColorSource.PlotColorFromObject) Then
                    colorPicker.Height = colorPicker.DesiredHeight
                    colorPicker.Show()
                Else
                    colorPicker.Hide()
                    colorPicker.Height = 0
                End If

                ' The same picker instance, held in a field, is added to each new menu, so its
                ' colour carries over between menus.
                GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)
            End If

            ' The base implementation is called directly because this class overrides
            ' Menu_AppendManageCollection as empty. That places the Manage Collection item once,
            ' below the custom controls.
            MyBase.Menu_AppendManageCollection(menu)
        End Sub

        ''' <summary>
        ''' This is the source choice shared by the menu controls. It starts as by-layer, is set by
        ''' the combo box handler and by an OK in the collection editor, and is read when building
        ''' the menu and when the picker colour changes.
        ''' </summary>
        Private comboBoxSource As ObjectPlotColorSource = ObjectPlotColorSource.PlotColorFromLayer

        ''' <summary>
        ''' WithEvents lets the Handles clause below bind to the picker's ColourChanged event.
        ''' Padding and width are scaled with UiAdjust, and the initial colour is red.
        ''' </summary>
        Private WithEvents colorPicker As New GH_ColourPicker() With {
            .BackColor = SystemColors.Window,
            .Padding = New Padding(Global_Proc.UiAdjust(10)),
            .Width = Global_Proc.UiAdjust(200),
            .Colour = Color.Red
                }

        ''' <summary>
        ''' Each colour change replaces all persistent data with one value built from
        ''' comboBoxSource. For example, with the source set to object and the picker moved to blue,
        ''' the data becomes a single object-sourced blue entry.
        ''' </summary>
        Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs) Handles colorPicker.ColourChanged
            Dim myPicker = TryCast(sender, GH_ColourPicker)

            If (Not myPicker Is Nothing) Then

                RecordPersistentDataEvent($"Set: {NickName}")
                PersistentData.Clear()

                Dim dataAttribute As GH_ObjectDraftingColor.Attributes = GetAttributeFromSource(comboBoxSource)

                PersistentData.Append(New GH_ObjectDraftingColor(dataAttribute))
                OnObjectChanged(GH_ObjectEventType.PersistentData)
                ExpireSolution(True)
            End If
        End Sub

        Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
            Dim myPicker As GH_ColourPicker = DirectCast(sender, GH_ColourPicker)
            If myPicker.Tag IsNot Nothing AndAlso TypeOf myPicker.Tag Is [GH_DocumentObject].ColourEventHandler Then
                DirectCast(myPicker.Tag, [GH_DocumentObject].ColourEventHandler).Invoke(myPicker, e)
            End If
        End Sub

        Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim sourceComboBox As ComboBox = DirectCast(sender, ComboBox)

            If (Not sourceComboBox Is Nothing) Then

                ' The indexes follow the order in which items were added: By Layer, By Parent, By
                ' Display, Other. Choosing By Parent stores one parent-sourced value and collapses
                ' the picker.
                Select Case (sourceComboBox.SelectedIndex)
                    Case 0 : comboBoxSource = ObjectPlotColorSource.PlotColorFromLayer
                    Case 1 : comboBoxSource = ObjectPlotColorSource.PlotColorFromParent
                    Case 2 : comboBoxSource = ObjectPlotColorSource.PlotColorFromDisplay
                    Case 3 : comboBoxSource = ObjectPlotColorSource.PlotColorFromObject
                End Select

                If (comboBoxSource = ObjectPlotColorSource.PlotColorFromObject) Then
                    colorPicker.Height = colorPicker.DesiredHeight
                    colorPicker.Show()
                Else
                    colorPicker.Hide()
                    colorPicker.Height = 0
                End If

                RecordPersistentDataEvent($"Set: {NickName}")
                PersistentData.Clear()

                Dim dataAttribute As GH_ObjectDraftingColor.Attributes = GetAttributeFromSource(comboBoxSource)

                PersistentData.Append(New GH_ObjectDraftingColor(dataAttribute))
                OnObjectChanged(GH_ObjectEventType.PersistentData)
                ExpireSolution(True)
            End If
        End Sub

        ''' <summary>
        ''' Only the object source takes the picker's colour. Every other source gets a default,
        ''' empty Color, because that colour is not used for those sources.
        ''' </summary>
        Private Function GetAttributeFromSource(source As ObjectPlotColorSource) As GH_ObjectDraftingColor.Attributes
            Dim data As ObjectPlotColorSource = source
            Dim colour As New Color

            Select Case data
                Case ObjectPlotColorSource.PlotColorFromObject : colour = colorPicker.Colour
            End Select

            Dim newAttributes As New GH_ObjectDraftingColor.Attributes With {.Source = data, .Value = colour}

            Return newAttributes
        End Function

        ''' <summary>
        ''' Overrides the inherited menu method to prevent Manage Collection for GH_Param types.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub

#End Region

    End Class

End Namespace
