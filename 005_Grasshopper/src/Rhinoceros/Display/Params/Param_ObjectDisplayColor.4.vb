' Provides a hidden parameter for object display colours, which users can set from a Rhino
' command-line prompt or from its context menu. The prompt takes a by-layer, by-parent or
' by-material option, comma-separated byte components, or a known colour name. The menu pairs a
' source combo box with one colour picker owned by the instance. A change to either one records an
' undo event and replaces the persistent data with a single value that GetAttributeFromSource
' builds from the remembered source field. It then notifies listeners and expires the solution.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports My.Resources
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Display.Params

  Public NotInheritable Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of ObjectDisplayColor)

    ''' <summary>
    ''' The picker starts hidden and zero-height, so it takes no menu space until the custom source
    ''' is shown; its handler is attached once for the life of the instance.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Colour", "Display Colour", "Contains a collection of object display colours", "Rhino", "Objects"))
      colorPicker.Hide()
      colorPicker.Height = 0
      AddHandler colorPicker.ColourChanged, New GH_ColourPicker.ColourChangedEventHandler(AddressOf ColorPicker_ColorChanged)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed id that identifies this parameter type in saved documents, so it must not change.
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
        Return Res_ObjectIcons.Param_ObjectDisplayColor_24x24
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplayColor
      Return ObjectDisplayColor.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDisplayColor) As GH_GetterResult

      ' Prompting needs an open Rhino document; without one the prompt is cancelled.
      If ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      ' Loops until an option or a parsable colour is given; invalid text prints a message and
      ' asks again.
      While True
        Dim gs = New GetString

        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))

        Dim optByLayer = gs.AddOption("ByLayer")

        Dim optByParent = gs.AddOption("ByParent")

        Dim optByMaterial = gs.AddOption("ByMaterial")

        ' Only an option click or typed text are handled; any other result, such as cancel, ends
        ' the prompt.
        Select Case gs.Get()

          Case GetResult.Option
            If gs.OptionIndex() = optByLayer Then
              value = ObjectDisplayColor.Value.ByLayer : Return GH_GetterResult.success
            End If
            If gs.OptionIndex() = optByParent Then
              value = ObjectDisplayColor.Value.ByParent : Return GH_GetterResult.success
            End If
            If gs.OptionIndex() = optByMaterial Then
              value = ObjectDisplayColor.Value.ByMaterial : Return GH_GetterResult.success
            End If
            Continue While

          Case GetResult.String

            Dim str As String = gs.StringResult()
            ' Empty parts are dropped, so "10,,20,30" still yields three components.
            Dim comp As String() = str.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            Dim r As Byte
            Dim g As Byte
            Dim b As Byte
            Dim a As Byte = 255

            ' Example: "10,20,30" gives three bytes with alpha left at 255; "300,0,0" fails
            ' Byte.TryParse and falls through to the name lookup.
            If comp.Length = 3 AndAlso Byte.TryParse(comp(0), r) AndAlso Byte.TryParse(comp(1), g) AndAlso Byte.TryParse(comp(2), b) Then
              value = New ObjectDisplayColor(ModelColor.FromArgb(r, g, b))
              Return GH_GetterResult.success
            End If

            ' With four parts the alpha is the fourth, so "10,20,30,128" becomes FromArgb(128, 10,
            ' 20, 30).
            If comp.Length = 4 AndAlso Byte.TryParse(comp(0), r) AndAlso Byte.TryParse(comp(1), g) AndAlso Byte.TryParse(comp(2), b) AndAlso Byte.TryParse(comp(3), a) Then
              value = New ObjectDisplayColor(ModelColor.FromArgb(a, r, g, b))
              Return GH_GetterResult.success
            End If

            ' Unknown names yield a colour whose IsKnownColor is false, which leads to the error
            ' message below.
            Dim c As Color = Color.FromName(gs.StringResult())
            If c.IsKnownColor Then
              value = New ObjectDisplayColor(CType(c, ModelColor))
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine(String.Format("{0} '{1}' is not a valid colour.", TypeName, gs.StringResult()))
            Continue While

          Case Else
            Return GH_GetterResult.cancel

        End Select

      End While

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDisplayColor)) As GH_GetterResult
      ' Entering several values at once is not supported and always cancels.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Adds nothing to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)

      ' The editor is shown only when no wires feed the parameter.
      If SourceCount = 0 Then
        Dim m_label_margin = New Padding(14, 0, 0, 0)
        Dim labelObjDisplayColour = New Label With {
          .Font = menu.Font, .ForeColor = menu.ForeColor, .Margin = m_label_margin, .Padding = m_label_margin, .Text = "Set Display Colour", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim comboBoxSource = New ComboBox With {
          .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill
        }
        comboBoxSource.Margin = New Padding(0, 0, 10, 0)
        comboBoxSource.Items.Add("By Layer")
        comboBoxSource.Items.Add("By Parent")
        comboBoxSource.Items.Add("By Material")
        ' The item order here must match the index mapping in ComboBox_SelectedIndexChanged and
        ' the preselection below.
        comboBoxSource.Items.Add("Custom…")

        ' Nothing when there is no persistent data, hence the null-conditional in the Select
        ' below.
        Dim value = PersistentData.AllData(True).OfType(Of ObjectDisplayColor)().FirstOrDefault()

        ' A source is preselected only for exactly one stored value; otherwise the box is left
        ' blank.
        If PersistentData.Count = 1 Then

          Select Case value?.Source
            Case ObjectColorSource.ColorFromLayer
              comboBoxSource.SelectedIndex = 0
            Case ObjectColorSource.ColorFromParent
              comboBoxSource.SelectedIndex = 1
            Case ObjectColorSource.ColorFromMaterial
              comboBoxSource.SelectedIndex = 2
            Case ObjectColorSource.ColorFromObject
              comboBoxSource.SelectedIndex = 3
          End Select
        Else
          comboBoxSource.SelectedIndex = -1
        End If
        ' Attached after the preselection, so setting the initial index does not rewrite the
        ' persistent data.
        AddHandler comboBoxSource.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

        Dim tlp As New TableLayoutPanel With {
          .ColumnCount = 2, .RowCount = 1, .Height = comboBoxSource.Height + 4, .Width = UiAdjust(225), .AutoSizeMode = AutoSizeMode.GrowAndShrink, .AutoSize = True, .Dock = DockStyle.Fill
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        tlp.Controls.Add(labelObjDisplayColour, 0, 0)
        tlp.Controls.Add(comboBoxSource, 1, 0)

        ' The label and combo row goes in first, so the picker appears beneath it.
        Menu_AppendCustomItem(menu, tlp)

        colorPicker.Font = menu.Font

        ' The field takes the stored source the combo box shows, so a stored custom colour shows the
        ' picker and a picker change keeps it custom.
        If comboBoxSource.SelectedIndex >= 0 Then Me.comboBoxSource = value.Source
        If Me.comboBoxSource = ObjectColorSource.ColorFromObject Then
          If value IsNot Nothing Then
            colorPicker.Colour = value.Color.Value
          End If
          ' Restores the real height that was zeroed while hidden.
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If

        Menu_AppendCustomItem(menu, colorPicker)

      End If
    End Sub

    ''' <summary>
    ''' Stores the picker's colour when the remembered source is custom; the undo event is recorded
    ''' before the data is cleared, so undo restores the previous value.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      If TypeOf sender Is GH_ColourPicker Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.Append(GetAttributeFromSource(comboBoxSource))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
      Dim picker = DirectCast(sender, GH_ColourPicker)
      If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      ' Index 0 to 3 maps to layer, parent, material and object colour, and the picker is shown
      ' only for the last.
      Dim comboBoxSource As ComboBox = DirectCast(sender, ComboBox)
      If comboBoxSource IsNot Nothing Then
        Select Case comboBoxSource.SelectedIndex
          Case 0
            Me.comboBoxSource = ObjectColorSource.ColorFromLayer
          Case 1
            Me.comboBoxSource = ObjectColorSource.ColorFromParent
          Case 2
            Me.comboBoxSource = ObjectColorSource.ColorFromMaterial
          Case 3
            Me.comboBoxSource = ObjectColorSource.ColorFromObject
        End Select
        If Me.comboBoxSource = ObjectColorSource.ColorFromObject Then
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        ' Choosing "Custom…" stores the picker's current colour right away, which is red until the
        ' user changes it.
        PersistentData.Append(GetAttributeFromSource(Me.comboBoxSource))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' A custom source returns the picker colour as a value; every other source is converted to a
    ''' value that carries only that source.
    ''' </summary>
    Private Function GetAttributeFromSource(source As ObjectColorSource) As ObjectDisplayColor.Value
      If source = ObjectColorSource.ColorFromObject Then
        Return CType(colorPicker.Colour, ModelColor)
      Else
        Return source
      End If
    End Function

    ''' <summary>
    ''' Remembers the source last chosen or shown in the menu, for this instance only.
    ''' </summary>
    Private comboBoxSource As ObjectColorSource = 0
    ''' <summary>
    ''' One picker per instance, reused by each menu that is built; it starts red.
    ''' </summary>
    Private ReadOnly colorPicker As New GH_ColourPicker With {
      .BackColor = SystemColors.Window, .Padding = New Padding(UiAdjust(10)), .Width = UiAdjust(200), .Colour = Color.Red
    }

    ''' <summary>
    ''' Adds no collection-management items to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' Do nothing
    End Sub

  End Class

End Namespace
