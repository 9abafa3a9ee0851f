' Defines two parameter types for object drafting attributes. Param_ObjectDrafting passes all
' casting to GH_ObjectDrafting.PreferredCast. Param_ObjectDraftingColor holds print colours, which
' come from a command-line prompt (a source option, an R,G,B or R,G,B,A text, or a known colour
' name) or from a context-menu combo box paired with a colour picker. The comboBoxSource field is
' state shared across its members: the combo handler writes it, and the picker handler and menu
' builder read it. Each menu edit replaces persistent data with exactly one value, records undo
' and expires the solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Represents object drafting attributes parameter
  ''' </summary>
  Public Class Param_ObjectDrafting
    Inherits GH_ModelDataParam(Of GH_ObjectDrafting)

#Region "Properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
    End Sub

#End Region

#Region "Collection management methods"
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDrafting
      ' Whatever the shared cast returns, Nothing included, is passed straight through.
      Dim objDrafting As GH_ObjectDrafting = GH_ObjectDrafting.PreferredCast(data)
      If objDrafting IsNot Nothing Then
        Return objDrafting
      End If
      Return Nothing
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Represents objecting drafting colors parameter
  ''' </summary>
  Public Class Param_ObjectDraftingColor
    Inherits GH_PersistentParam(Of GH_ObjectDraftingColor)

#Region "Fields"

    ''' <summary>
    ''' This field holds the source last chosen in the combo box and starts as from-layer. The menu
    ''' builder decides picker visibility from this field rather than from the stored value.
    ''' </summary>
    Private comboBoxSource As ObjectPlotColorSource = ObjectPlotColorSource.PlotColorFromLayer
    ''' <summary>
    ''' One picker instance is kept for the parameter's lifetime and appended again each time the
    ''' menu is built.
    ''' </summary>
    Private colorPicker As New GH_ColourPicker() With {
      .BackColor = SystemColors.Window,
      .Padding = New Padding(Global_Proc.UiAdjust(10)),
      .Width = Global_Proc.UiAdjust(200),
      .Colour = Color.Red
    }

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3E972AA1-906F-4957-9E1F-956CB1429030}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingColour_24x24
      End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Print Colour", "Print Colour", "Contains a collection of object print colours", "Rhino", "Objects"))
      ' Zero height plus Hide keeps the picker from taking menu space until the custom source is
      ' chosen.
      colorPicker.Hide()
      colorPicker.Height = 0
      AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
    End Sub

#End Region

#Region "Collection management methods"

    ''' <summary>
    ''' Try to cast user input to an ObjectDraftingColor type of object
    ''' To support casting from color data we delegate to GH_ObjectDraftingColor.PreferredCast(...)
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDraftingColor
      ' Conversion is delegated to GH_ObjectDraftingColor.PreferredCast. A Nothing result means
      ' the input is rejected.
      Dim additionalAttributeNames As GH_ObjectDraftingColor = GH_ObjectDraftingColor.PreferredCast(data)
      If additionalAttributeNames IsNot Nothing Then
        Return additionalAttributeNames
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingColor) As GH_GetterResult
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If
      ' The prompt repeats after unrecognised colour text or an unmatched option index, and ends
      ' only on success or cancel.
      Do
        Dim gs As New GetString()
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))

        Dim optLayer = gs.AddOption("ByLayer")
        Dim optParent = gs.AddOption("ByParent")
        Dim optDisplay = gs.AddOption("ByDisplay")
        Select Case gs.Get
          Case GetResult.Option
            Select Case gs.OptionIndex
              Case optLayer
                ' Each option stores the corresponding source-only value rather than a concrete
                ' colour.
                value = CType(GH_ObjectDraftingColor.Value.ByLayer, GH_ObjectDraftingColor)
                Return GH_GetterResult.success
              Case optParent
                value = CType(GH_ObjectDraftingColor.Value.ByParent, GH_ObjectDraftingColor)
                Return GH_GetterResult.success
              Case optDisplay
                value = CType(GH_ObjectDraftingColor.Value.ByDisplay, GH_ObjectDraftingColor)
                Return GH_GetterResult.success
            End Select
          Case GetResult.String
            ' Splitting on commas drops empty entries, so "255,,0,0" yields three parts and is
            ' read as RGB.
            Dim txt As String() = gs.StringResult().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim val0, val1, val2, val3 As Byte
            val3 = 255
            ' Three parts, each parsed as 0–255, give an opaque colour. For example, "255,128,0"
            ' is orange.
            If txt.Length = 3 AndAlso Byte.TryParse(txt(0), val0) AndAlso Byte.TryParse(txt(1), val1) AndAlso Byte.TryParse(txt(2), val2) Then
              value = New GH_ObjectDraftingColor(CType(ModelColor.FromArgb(val0, val1, val2), GH_ObjectDraftingColor.Value))
              Return GH_GetterResult.success
            ElseIf txt.Length = 4 AndAlso Byte.TryParse(txt(0), val0) AndAlso Byte.TryParse(txt(1), val1) AndAlso Byte.TryParse(txt(2), val2) AndAlso Byte.TryParse(txt(3), val3) Then
              ' With four parts the last one is alpha and is passed first to FromArgb. For
              ' example, "255,0,0,128" is red at alpha 128.
              value = New GH_ObjectDraftingColor(CType(ModelColor.FromArgb(val3, val0, val1, val2), GH_ObjectDraftingColor.Value))
              Return GH_GetterResult.success
            Else
              ' The whole unsplit text is tried as a colour name such as "Red". Color.FromName
              ' returns a non-known colour for an unrecognised name, so IsKnownColor rejects it, a
              ' message is printed and the prompt repeats.
              Dim val As Color = Color.FromName(gs.StringResult())
              If val.IsKnownColor Then
                value = New GH_ObjectDraftingColor(CType(CType(val, ModelColor), GH_ObjectDraftingColor.Value))
                Return GH_GetterResult.success
              Else
                RhinoApp.WriteLine(String.Format("{0} '{1}' is not a valid colour.", TypeName, gs.StringResult()))
              End If
            End If
          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingColor)) As GH_GetterResult
      ' Prompting for several colours at once is not offered and always cancels.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Left empty so the default single-value prompt item does not appear in the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' The source combo box and picker are added only when no inputs feed the parameter.
      Dim bootstrapped = SourceCount = 0
      If Not bootstrapped Then
        Return
      End If
      Dim labelPlotColorSource As New Label
      labelPlotColorSource.Font = menu.Font
      labelPlotColorSource.ForeColor = menu.ForeColor
      Dim zero As New Padding(0, 0, 0, 0)
      labelPlotColorSource.Padding = zero
      labelPlotColorSource.Margin = zero
      labelPlotColorSource.Text = "Set Colour Source"
      labelPlotColorSource.Dock = DockStyle.Fill
      labelPlotColorSource.TextAlign = ContentAlignment.MiddleLeft

      Dim comboBoxPlotColorSource As New ComboBox()
      comboBoxPlotColorSource.DropDownStyle = ComboBoxStyle.DropDownList
      comboBoxPlotColorSource.Dock = DockStyle.Fill

      comboBoxPlotColorSource.Items.Add("By Layer")
      comboBoxPlotColorSource.Items.Add("By Parent")
      comboBoxPlotColorSource.Items.Add("By Display")
      comboBoxPlotColorSource.Items.Add("Custom…")
      ' Only the first stored colour is read. The combo box is preselected only when the data
      ' count is exactly one; otherwise it starts with no selection.
      Dim value = PersistentData.AllData(True).OfType(Of GH_ObjectDraftingColor)().FirstOrDefault()
      If PersistentData.Count = 1 Then

        Select Case value?.Source
          Case ObjectPlotColorSource.PlotColorFromLayer
            comboBoxPlotColorSource.SelectedIndex = 0
          Case ObjectPlotColorSource.PlotColorFromParent
            comboBoxPlotColorSource.SelectedIndex = 1
          Case ObjectPlotColorSource.PlotColorFromDisplay
            comboBoxPlotColorSource.SelectedIndex = 2
          Case ObjectPlotColorSource.PlotColorFromObject
            comboBoxPlotColorSource.SelectedIndex = 3
        End Select
      Else
        comboBoxPlotColorSource.SelectedIndex = -1
      End If
      ' The handler is attached after preselection, so setting SelectedIndex above does not
      ' rewrite persistent data.
      AddHandler comboBoxPlotColorSource.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

      Dim container As New TableLayoutPanel()
      container.ColumnCount = 2
      container.RowCount = 1
      container.Height = comboBoxPlotColorSource.Height + 4
      container.Width = Global_Proc.UiAdjust(225)
      container.AutoSizeMode = AutoSizeMode.GrowAndShrink
      container.AutoSize = True
      container.Dock = DockStyle.Fill
      container.BackColor = SystemColors.Window
      ' Two equal percentage weights split the row evenly between the label and the combo box.
      container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
      container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
      container.Controls.Add(labelPlotColorSource, 0, 0)
      container.Controls.Add(comboBoxPlotColorSource, 1, 0)

      GH_DocumentObject.Menu_AppendCustomItem(menu, container)

      colorPicker.Font = menu.Font

      ' When the field says custom, the picker is sized and shown, and it is seeded from the first
      ' stored colour if one exists.
      If comboBoxSource = ObjectPlotColorSource.PlotColorFromObject Then
        If value IsNot Nothing Then
          colorPicker.Colour = CType(value.Color.Value, Color)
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
    ''' A colour change rebuilds the single persistent value from the current comboBoxSource. It
    ''' therefore stores the picker colour only while the custom source is selected.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim colorPicker = TryCast(sender, GH_ColourPicker)
      If colorPicker Is Nothing Then
        Return
      End If
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      Me.PersistentData.Append(CType(GetAttributeFromSource(comboBoxSource), GH_ObjectDraftingColor))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' This forwards picker events to a ColourEventHandler stored in the picker's Tag. It returns
    ''' quietly when the Tag is missing or holds another type.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(sender As Object, e As GH_ColourPickerEventArgs)
      Dim picker As GH_ColourPicker = DirectCast(sender, GH_ColourPicker)
      If picker.Tag Is Nothing OrElse Not (TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler) Then
        Return
      End If
      DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim cb = DirectCast(sender, ComboBox)
      If cb Is Nothing Then
        Return
      End If
      ' Indexes 0–3 follow the item order added in Menu_AppendPromptMore. Index -1 leaves the
      ' field unchanged.
      Select Case cb.SelectedIndex
        Case 0
          comboBoxSource = ObjectPlotColorSource.PlotColorFromLayer
        Case 1
          comboBoxSource = ObjectPlotColorSource.PlotColorFromParent
        Case 2
          comboBoxSource = ObjectPlotColorSource.PlotColorFromDisplay
        Case 3
          comboBoxSource = ObjectPlotColorSource.PlotColorFromObject
      End Select

      ' The picker is toggled here as well as in the menu builder, so it appears or hides while
      ' the menu is still open.
      If comboBoxSource = ObjectPlotColorSource.PlotColorFromObject Then
        colorPicker.Height = colorPicker.DesiredHeight
        colorPicker.Show()
      Else
        colorPicker.Hide()
        colorPicker.Height = 0
      End If
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      ' A source choice always replaces all persistent data with one value. Choosing custom
      ' immediately stores the picker's current colour, which is red at first.
      Me.PersistentData.Clear()
      Me.PersistentData.Append(CType(GetAttributeFromSource(comboBoxSource), GH_ObjectDraftingColor))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' For the custom source, the picker colour is converted to ModelColor and then to a Value. For
    ''' any other source, the enum itself is cast, so PlotColorFromParent yields the by-parent
    ''' value.
    ''' </summary>
    Private Function GetAttributeFromSource(ByVal source As ObjectPlotColorSource) As GH_ObjectDraftingColor.Value
      If source = ObjectPlotColorSource.PlotColorFromObject Then
        Return CType(CType(colorPicker.Colour, ModelColor), GH_ObjectDraftingColor.Value)
      Else
        Return CType(source, GH_ObjectDraftingColor.Value)
      End If
    End Function

    ''' <summary>
    ''' Left empty so the default collection-management items do not appear in the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

End Namespace
