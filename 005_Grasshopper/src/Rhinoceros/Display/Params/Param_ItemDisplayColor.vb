' Lets a user set one item display colour in three ways: typing it at the Rhino command line, or
' using a right-click menu with a colour-source drop-down and a colour picker. Prompt_Singular
' loops until it gets a usable answer or the user cancels. It accepts the
' ByLayer/ByParent/ByObject options, "r,g,b" or "a,r,g,b" byte lists, or a known colour name.
' Menu_AppendPromptMore builds a combo box and a colour picker and links each to the other through
' its Tag. Their change handlers then rebuild the persistent data from both controls via
' ToDisplayColor.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  ''' ItemDisplayColor Goo Parameter
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  Public NotInheritable Class Param_ItemDisplayColor
    Inherits GH_PersistentParam(Of ItemDisplayColor)

    ''' <summary>
    ''' Gets the unique ID for this parameter kind.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed identity of this parameter kind; changing it stops saved definitions from matching
        ' this class.
        Return New Guid("{469638DB-9AC7-4154-9F80-19E6AD15C8C2}")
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
      MyBase.New(New GH_InstanceDescription("Item Display Colour", "Display Colour", "Contains a collection of item display colours", "Rhino", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ItemDisplayColor
      Return ItemDisplayColor.Cast(data)
    End Function
    ''' <summary>
    ''' Without an active Rhino document there is no command line to prompt on, so the request is
    ''' cancelled at once.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ItemDisplayColor) As GH_GetterResult
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      ' Each pass builds a fresh GetString and registers the three options, so the option indices
      ' are valid only within that pass.
      Do
        Dim gs As New GetString
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        Dim idxByLayer As Integer = gs.AddOption("ByLayer")
        Dim idxByParent As Integer = gs.AddOption("ByParent")
        Dim idxByObject As Integer = gs.AddOption("ByObject")
        Dim res As GetResult = gs.Get()
        ' An option index that matches none of the three falls through to Continue Do and prompts
        ' again rather than returning.
        If res = GetResult.[Option] Then
          Dim optionIdx As Integer = gs.OptionIndex()
          If optionIdx = idxByLayer Then
            value = CType(ItemDisplayColor.Value.ByLayer, ItemDisplayColor)
            Return GH_GetterResult.success
          ElseIf optionIdx = idxByParent Then
            value = CType(ItemDisplayColor.Value.ByParent, ItemDisplayColor)
            Return GH_GetterResult.success
          ElseIf optionIdx = idxByObject Then
            value = CType(ItemDisplayColor.Value.ByObject, ItemDisplayColor)
            Return GH_GetterResult.success
          End If
          Continue Do
        End If
        ' Anything other than a typed string or an option, such as Escape, ends the prompt as
        ' cancelled.
        If res <> GetResult.[String] Then Return GH_GetterResult.cancel

        Dim s As String = gs.StringResult()
        ' RemoveEmptyEntries drops doubled commas, so "255,,0,0" yields three parts and parses as
        ' opaque red.
        Dim split = s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

        Dim r As Byte
        Dim g As Byte
        Dim b As Byte
        ' Alpha defaults to 255, so the three-part form always gives a fully opaque colour.
        Dim a As Byte = 255
        ' Byte.TryParse rejects values outside 0–255, so "300,0,0" fails here and in the four-part
        ' test and goes on to the colour-name lookup.
        If split.Length = 3 AndAlso Byte.TryParse(split(0), r) AndAlso Byte.TryParse(split(1), g) AndAlso Byte.TryParse(split(2), b) Then
          value = New ItemDisplayColor(CType(ModelColor.FromArgb(r, g, b), ItemDisplayColor.Value))
          Return GH_GetterResult.success
        End If
        ' In the four-part form the first number is alpha: "128,255,0,0" becomes FromArgb(128,
        ' 255, 0, 0), a half-transparent red.
        If split.Length = 4 AndAlso Byte.TryParse(split(0), r) AndAlso Byte.TryParse(split(1), g) AndAlso Byte.TryParse(split(2), b) AndAlso Byte.TryParse(split(3), a) Then
          value = New ItemDisplayColor(CType(ModelColor.FromArgb(a, r, g, b), ItemDisplayColor.Value))
          Return GH_GetterResult.success
        End If

        ' Fallback for input that is not a byte list; only names that Color.FromName recognises
        ' count, such as "Red".
        Dim col As Color = Color.FromName(gs.StringResult())
        If col.IsKnownColor Then
          value = New ItemDisplayColor(CType(CType(col, ModelColor), ItemDisplayColor.Value))
          Return GH_GetterResult.success
        End If

        ' Invalid input is reported on the command line and the loop prompts again instead of
        ' cancelling.
        RhinoApp.WriteLine($"{TypeName} '{gs.StringResult()}' is not a valid colour.")
      Loop
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ItemDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      ' Do nothing
    End Sub
    ''' <summary>
    ''' The inline editor is offered only when nothing is wired in, because persistent data is
    ''' ignored once sources exist.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      If SourceCount > 0 Then Return

      Dim nnpadding As New Padding(0, 0, 0, 0)
      Dim nnfont As System.Drawing.Font = menu.Font
      Dim nncolor As Color = menu.ForeColor

      Dim nickNameLabel As New Windows.Forms.Label With {
        .Font = nnfont,
        .ForeColor = nncolor,
        .Margin = nnpadding,
        .Padding = nnpadding,
        .Text = Name,
        .Dock = DockStyle.Fill,
        .TextAlign = ContentAlignment.MiddleLeft
    }

      Dim cbox As New ComboBox With {
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Dock = DockStyle.Fill
      }
      cbox.Items.Add("By Layer")
      cbox.Items.Add("By Parent")
      cbox.Items.Add("By Object")
      cbox.Items.Add("Custom…")
      ' The first stored colour, if any, sets the initial combo choice and the picker colour
      ' below.
      Dim displayColor As ItemDisplayColor = PersistentData.AllData(True).OfType(Of ItemDisplayColor)().FirstOrDefault()
      ' The selection is preset only when exactly one value is stored; otherwise the combo starts
      ' empty.
      If Me.PersistentData.Count() = 1 Then
        Dim storedSource = displayColor?.Source
        If storedSource.HasValue AndAlso storedSource = ItemColorSource.ColorFromLayer Then cbox.SelectedIndex = 0
        If storedSource.HasValue AndAlso storedSource = ItemColorSource.ColorFromParent Then cbox.SelectedIndex = 1
        If storedSource.HasValue AndAlso storedSource = ItemColorSource.ColorFromObject Then cbox.SelectedIndex = 2
        If storedSource.HasValue AndAlso storedSource = 4 Then cbox.SelectedIndex = 3
      Else
        cbox.SelectedIndex = -1
      End If
      ' The handler is attached after the initial SelectedIndex is set, so presetting the
      ' selection does not rewrite persistent data.
      AddHandler cbox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      Dim tlp As New TableLayoutPanel With {
        .ColumnCount = 2,
        .RowCount = 1,
        .Height = cbox.Height + 4,
        .Width = Global_Proc.UiAdjust(225),
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .AutoSize = True,
        .Dock = DockStyle.Fill
      }
      tlp.BackColor = SystemColors.Window
      tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
      tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
      tlp.Controls.Add(nickNameLabel, 0, 0)
      tlp.Controls.Add(cbox, 1, 0)
      GH_DocumentObject.Menu_AppendCustomItem(menu, tlp)

      ' The picker starts as red, hidden and with zero height, so it takes up no menu space unless
      ' "Custom…" is selected.
      Dim colorPicker As New GH_ColourPicker With {
        .BackColor = SystemColors.Window,
        .Padding = New Padding(Global_Proc.UiAdjust(10)),
        .Width = Global_Proc.UiAdjust(200),
        .Colour = Color.Red
      }
      colorPicker.Hide()
      colorPicker.Height = 0
      AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged

      colorPicker.Font = menu.Font
      If cbox.SelectedIndex = 3 Then
        If displayColor IsNot Nothing Then
          colorPicker.Colour = CType(displayColor.Color.Value, Color)
        End If
        colorPicker.Height = colorPicker.DesiredHeight
        colorPicker.Show()
      Else
        colorPicker.Hide()
        colorPicker.Height = 0
      End If

      ' The cross-linked Tags let each change handler find its partner control without any fields
      ' on the parameter.
      cbox.Tag = colorPicker
      colorPicker.Tag = cbox
      GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)
    End Sub
    ''' <summary>
    ''' Maps combo positions to colour sources. Position 3 ("Custom…") maps to ColorFromMaterial,
    ''' which ToDisplayColor treats as "use the picker colour". No selection (-1) falls back to
    ''' ColorFromLayer.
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
          Return ItemColorSource.ColorFromMaterial
        Case Else
          Return ItemColorSource.ColorFromLayer
      End Select
    End Function
    ''' <summary>
    ''' Any picker change replaces all persistent data with a single value built from the current
    ''' combo and picker state. The undo record is taken before the data is cleared.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim picker As GH_ColourPicker = TryCast(sender, GH_ColourPicker)
      Dim combo As ComboBox = TryCast(picker?.Tag, ComboBox)
      If picker Is Nothing OrElse combo Is Nothing Then Return

      RecordPersistentDataEvent($"Set: {NickName}")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(CType(ToDisplayColor(combo, picker), ItemDisplayColor))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Dim picker As GH_ColourPicker = CType(sender, GH_ColourPicker)
      If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        CType(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub
    ''' <summary>
    ''' Shows the picker only for the custom choice, then stores the new value. Height is zeroed on
    ''' hide so the menu collapses around it.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo As ComboBox = CType(sender, ComboBox)
      Dim picker As GH_ColourPicker = CType(combo?.Tag, GH_ColourPicker)
      If combo Is Nothing OrElse picker Is Nothing Then Return

      If ColorSource(combo) = ItemColorSource.ColorFromMaterial Then
        picker.Height = picker.DesiredHeight
        picker.Show()
      Else
        picker.Hide()
        picker.Height = 0
      End If

      RecordPersistentDataEvent($"Set: {NickName}")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(CType(ToDisplayColor(combo, picker), ItemDisplayColor))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Builds the stored value from the controls: for the custom choice the picker colour is
    ''' converted through ModelColor; for every other choice the colour-source value itself is cast.
    ''' </summary>
    Private Shared Function ToDisplayColor(combo As ComboBox, picker As GH_ColourPicker) As ItemDisplayColor.Value
      Dim colorSrc = ColorSource(combo)

      If colorSrc = ItemColorSource.ColorFromMaterial Then
        Return CType(CType(picker.Colour, ModelColor), ItemDisplayColor.Value)
      Else
        Return CType(colorSrc, ItemDisplayColor.Value)
      End If
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      ' Do nothing
    End Sub

  End Class

End Namespace
