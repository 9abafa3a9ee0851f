' Holds object print colours, each being either a colour source (by layer, by parent or by
' display) or a custom ARGB colour. The command-line prompt accepts the three source options, a
' comma-separated RGB or ARGB string, or a known colour name. The right-click menu builds a new
' caption and source combo box each time it opens, plus one long-lived colour picker that is shown
' only while Custom is the chosen source. Both the combo and the picker rewrite the persistent
' data as a single value, built by GetAttributeFromSource from the shared comboBoxSource field and
' the picker's current colour.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Drafting.Params
    Public NotInheritable Class Param_ObjectDraftingColor
        Inherits GH_PersistentParam(Of ObjectDraftingColor)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("3E972AA1-906F-4957-9E1F-956CB1429030")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_DraftingColour_24x24
            End Get
        End Property

        Public Sub New()
            ' The picker is configured once here and reused on every menu opening. Starting hidden
            ' with zero height keeps it from taking menu space until Custom is chosen. Subscribing
            ' here, rather than in the menu code, keeps a single ColourChanged handler however
            ' often the menu is rebuilt.
            MyBase.New(New GH_InstanceDescription("Object Print Colour", "Print Colour", "Contains a collection of object print colours", "Rhino", "Params"))
            colorPicker.BackColor = System.Drawing.SystemColors.Window
            colorPicker.Padding = New Padding(Global_Proc.UiAdjust(10))
            colorPicker.Width = Global_Proc.UiAdjust(200)
            colorPicker.Colour = System.Drawing.Color.Red
            colorPicker.Hide()
            colorPicker.Height = 0
            AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
        End Sub

        Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectDraftingColor
            Return ObjectDraftingColor.Cast(data)
        End Function

        ''' <summary>
        ''' Loops until a valid option or colour string is entered or the prompt is cancelled. An
        ''' unmatched option index or an unparseable string falls through to the next pass, which
        ''' uses a fresh GetString.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingColor) As GH_GetterResult
            If Instances.ActiveRhinoDoc Is Nothing Then
                Return GH_GetterResult.cancel
            End If

            Dim gs As GetString
            Dim idByLayer, idByParent, idByDisplay As Integer

            Do
                gs = New GetString()

                gs.SetCommandPrompt($"{TypeName} Name")
                idByLayer = gs.AddOption("ByLayer")
                idByParent = gs.AddOption("ByParent")
                idByDisplay = gs.AddOption("ByDisplay")

                Select Case gs.Get()
                    Case GetResult.Option
                        Select Case gs.OptionIndex()
                            Case idByLayer
                                value = CType(ObjectDraftingColor.Value.ByLayer, ObjectDraftingColor)
                                Return GH_GetterResult.success
                            Case idByParent
                                value = CType(ObjectDraftingColor.Value.ByParent, ObjectDraftingColor)
                                Return GH_GetterResult.success
                            Case idByDisplay
                                value = CType(ObjectDraftingColor.Value.ByDisplay, ObjectDraftingColor)
                                Return GH_GetterResult.success
                        End Select

                    Case GetResult.String

                        ' RemoveEmptyEntries drops blank fields, so "255,,0,0" counts as three
                        ' parts, not four.
                        Dim input = gs.StringResult().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

                        Dim r, g, b, a As Byte
                        a = 255
                        ' Three parts are read as R,G,B, so "255,128,0" gives R=255, G=128, B=0.
                        ' Four parts are read as A,R,G,B, so "128,255,0,0" gives alpha 128 over
                        ' pure red. Byte.TryParse rejects anything outside 0–255, so "300,0,0"
                        ' fails both branches and goes on to the name lookup.
                        If input.Length = 3 AndAlso Byte.TryParse(input(0), r) AndAlso Byte.TryParse(input(1), g) AndAlso Byte.TryParse(input(2), b) Then
                            value = New ObjectDraftingColor(CType(ModelColor.FromArgb(r, g, b), ObjectDraftingColor.Value))
                            Return GH_GetterResult.success
                        ElseIf input.Length = 4 AndAlso Byte.TryParse(input(0), a) AndAlso Byte.TryParse(input(1), r) AndAlso Byte.TryParse(input(2), g) AndAlso Byte.TryParse(input(3), b) Then
                            value = New ObjectDraftingColor(CType(ModelColor.FromArgb(a, r, g, b), ObjectDraftingColor.Value))
                            Return GH_GetterResult.success
                        End If

                        ' Color.FromName does not throw on unknown names; it returns a colour
                        ' whose IsKnownColor is False, and that flag is the rejection test.
                        Dim namedColor = System.Drawing.Color.FromName(gs.StringResult())

                        If namedColor.IsKnownColor Then
                            value = New ObjectDraftingColor(CType(CType(namedColor, ModelColor), ObjectDraftingColor.Value))
                            Return GH_GetterResult.success
                        End If

                        ' After the message the Select ends and the loop prompts again.
                        RhinoApp.WriteLine($"{TypeName} '{gs.StringResult()}' is not a valid colour.")

                    Case Else
                        Return GH_GetterResult.cancel
                End Select
            Loop
        End Function

        ''' <summary>
        ''' Several colours cannot be entered at once from the command line.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingColor)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' This empty override removes the base single-value prompt entry; Menu_AppendPromptMore
        ''' supplies the menu editor instead.
        ''' </summary>
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
            ' The controls only appear when no sources are wired, since they edit persistent data.
            If SourceCount <> 0 Then Return
            'Text label
            Dim labelPadding As New Padding(14, 0, 0, 0)
            Dim caption As New Label() With {
                .Font = menu.Font,
                .ForeColor = menu.ForeColor,
                .Padding = labelPadding,
                .Margin = labelPadding,
                .Text = "Set Drafting Colour",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            'Combo box, showing colour source options
            Dim sourceCombo As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Dock = DockStyle.Fill
            }
            ' Item order fixes the index mapping: 0 is layer, 1 is parent, 2 is display and 3 is
            ' custom. Both the preselection below and ComboBox_SelectedIndexChanged assume this
            ' order.
            sourceCombo.Margin = New Padding(0, 0, 10, 0)
            sourceCombo.Items.Add("By Layer")
            sourceCombo.Items.Add("By Parent")
            sourceCombo.Items.Add("By Display")
            sourceCombo.Items.Add("Custom…")
            ' AllData(True) skips null items. FirstColor supplies both the preselection and the
            ' picker's starting colour.
            Dim FirstColor = PersistentData.AllData(True).OfType(Of ObjectDraftingColor).FirstOrDefault()
            ' With zero items, or more than one, there is no single source to show, so the combo
            ' starts blank.
            If PersistentData.Count() = 1 Then
                'If parameter only contains one data element, select the matching colour source
                Select Case FirstColor?.Source
                    Case ObjectPlotColorSource.PlotColorFromLayer
                        sourceCombo.SelectedIndex = 0
                    Case ObjectPlotColorSource.PlotColorFromParent
                        sourceCombo.SelectedIndex = 1
                    Case ObjectPlotColorSource.PlotColorFromDisplay
                        sourceCombo.SelectedIndex = 2
                    Case ObjectPlotColorSource.PlotColorFromObject
                        sourceCombo.SelectedIndex = 3
                End Select
            Else
                sourceCombo.SelectedIndex = -1
            End If
            ' Attached after the preselection, so setting SelectedIndex above does not fire the
            ' handler and rewrite the data merely by opening the menu.
            AddHandler sourceCombo.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

            'Build Table
            Dim tLayoutPanel = New TableLayoutPanel()

            tLayoutPanel.ColumnCount = 2
            tLayoutPanel.RowCount = 1
            tLayoutPanel.Height = sourceCombo.Height + 4
            tLayoutPanel.Width = Global_Proc.UiAdjust(225)
            tLayoutPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
            tLayoutPanel.AutoSize = True
            tLayoutPanel.Dock = DockStyle.Fill
            ' Two equal percentage columns split the row evenly between the caption and the combo.
            tLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
            tLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
            tLayoutPanel.Controls.Add(caption, 0, 0)
            tLayoutPanel.Controls.Add(sourceCombo, 1, 0)
            GH_DocumentObject.Menu_AppendCustomItem(menu, tLayoutPanel)
            colorPicker.Font = menu.Font
            ' Visibility follows comboBoxSource, which holds the last combo choice made on this
            ' instance (By Layer until changed), not the source of the stored data.
            If comboBoxSource = ObjectPlotColorSource.PlotColorFromObject Then
                If FirstColor IsNot Nothing Then
                    colorPicker.Colour = CType(FirstColor.Color.Value, System.Drawing.Color)
                End If
                colorPicker.Height = colorPicker.DesiredHeight
                colorPicker.Show()
            Else
                colorPicker.Hide()
                colorPicker.Height = 0
            End If
            GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)
        End Sub

        ''' <summary>
        ''' Fires on any colour edit. The stored value is built from comboBoxSource, so the picker
        ''' colour only reaches the data when the source is Custom.
        ''' </summary>
        Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
            If TypeOf sender IsNot GH_ColourPicker Then Return
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.Append(CType(GetAttributeFromSource(comboBoxSource), ObjectDraftingColor))
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Forwards a picker event to the GH_DocumentObject.ColourEventHandler stored in the
        ''' picker's Tag; a missing Tag, or one of another type, does nothing.
        ''' </summary>
        Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
            'Find out who raised the event
            Dim picker = CType(sender, GH_ColourPicker)
            'Pull the ColorEventHandler from the tag object
            If picker.Tag IsNot Nothing AndAlso TypeOf (picker.Tag) Is GH_DocumentObject.ColourEventHandler Then
                CType(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
            End If
        End Sub

        Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Picker = DirectCast(sender, ComboBox)
            If Picker Is Nothing Then Return

            ' Maps the index back to a source using the item order set in Menu_AppendPromptMore;
            ' any other index leaves comboBoxSource unchanged.
            Select Case Picker.SelectedIndex
                Case 0
                    Me.comboBoxSource = ObjectPlotColorSource.PlotColorFromLayer
                Case 1
                    Me.comboBoxSource = ObjectPlotColorSource.PlotColorFromParent
                Case 2
                    Me.comboBoxSource = ObjectPlotColorSource.PlotColorFromDisplay
                Case 3
                    Me.comboBoxSource = ObjectPlotColorSource.PlotColorFromObject
            End Select

            If comboBoxSource = ObjectPlotColorSource.PlotColorFromObject Then
                colorPicker.Height = colorPicker.DesiredHeight
                colorPicker.Show()
            Else
                colorPicker.Hide()
                colorPicker.Height = 0
            End If

            ' Whatever the choice, the data becomes one value. Picking By Parent stores the
            ' ByParent source, while picking Custom stores the picker's current colour.
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.Append(CType(GetAttributeFromSource(comboBoxSource), ObjectDraftingColor))
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' For Custom, the picker colour is converted through ModelColor into a value; every other
        ''' source converts the enum itself into a value.
        ''' </summary>
        Private Function GetAttributeFromSource(ByVal source As ObjectPlotColorSource) As ObjectDraftingColor.Value
            If source = ObjectPlotColorSource.PlotColorFromObject Then
                Return CType(CType(colorPicker.Colour, ModelColor), ObjectDraftingColor.Value)
            Else
                Return CType(source, ObjectDraftingColor.Value)
            End If
        End Function

        ''' <summary>
        ''' Shared by the combo handler, the picker handler and the menu builder. It lives as long
        ''' as the parameter, so the last choice persists between menu openings.
        ''' </summary>
        Private comboBoxSource As ObjectPlotColorSource = ObjectPlotColorSource.PlotColorFromLayer

        ''' <summary>
        ''' One picker per parameter, created with it and appended to each rebuilt menu.
        ''' </summary>
        Private colorPicker As New GH_ColourPicker()

        ''' <summary>
        ''' This empty override suppresses the collection-management menu entry.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub
    End Class
End Namespace
