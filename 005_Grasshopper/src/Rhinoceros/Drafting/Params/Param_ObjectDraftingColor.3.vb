' A persistent Grasshopper parameter for object print colour. Each value pairs a source (layer,
' parent, display or object) with a colour that is filled in only for the object source. Values
' come from casting GH_ObjectDraftingColor.Attributes, from a command-line prompt, from the
' persistent data editor, or from a context-menu combo box plus a colour picker. The
' comboBoxSource field holds the last chosen source and links these paths: the editor's OK path,
' the combo handler and the picker handler all set or read it, GetAttributeFromSource builds the
' stored value from it, and menu building uses it to show or hide the picker. Each edit records
' undo, replaces PersistentData, raises a changed event and expires the solution.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Commands
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting.Params

  Public Class Param_ObjectDraftingColor
    Inherits GH_PersistentParam(Of GH_ObjectDraftingColor)

    ''' <summary>
    ''' A single picker belongs to this parameter and is placed into each newly built context menu.
    ''' Its ColourChanged handler is attached once, in the constructor.
    ''' </summary>
    Private WithEvents colorPicker As GUI.GH_ColourPicker
#Region "Fundamentals"

    ''' <summary>
    ''' Gets the unique ID for this parameter instance.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3E972AA1-906F-4957-9E1F-956CB1429030}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingColour_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ObjectDraftingColor"/> class.
    ''' </summary>
    Public Sub New()

      MyBase.New(New GH_InstanceDescription("Object Print Colour", "Print Colour", "Contains a collection of object print colours", "Params", "Objects"))
      ' The picker starts hidden with zero height, so it takes no menu space until the object
      ' source is chosen. Its starting colour is red.
      colorPicker = New GH_ColourPicker()
      colorPicker.BackColor = System.Drawing.SystemColors.Window
      colorPicker.Padding = New System.Windows.Forms.Padding(Global_Proc.UiAdjust(10))
      colorPicker.Width = Global_Proc.UiAdjust(200)
      colorPicker.Colour = Drawing.Color.Red
      colorPicker.Hide()
      colorPicker.Height = 0
      AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
    End Sub

#End Region

    ''' <summary>
    ''' This is the method that actually does the data cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDraftingColor
      ' Only GH_ObjectDraftingColor.Attributes passes the TryCast. That value is then converted to
      ' the goo type through CType.
      Return CType(TryCast(data, GH_ObjectDraftingColor.Attributes), GH_ObjectDraftingColor)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingColor) As GH_GetterResult
      ' The prompt needs an active Rhino document. Menu_AppendPromptOne hides the item under the
      ' same condition.
      If Instances.ActiveRhinoDoc Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Dim gn As Rhino.Input.Custom.GetString
      Dim num_byLayer As Integer
      Dim num_byParent As Integer
      Dim num_byDisplay As Integer

      ' Each pass builds a new GetString with the three source options. The options set a
      ' source-only value and return straight away. Typed text is read as a colour, and text that
      ' cannot be read re-prompts.
      While True
        gn = New Rhino.Input.Custom.GetString
        gn.SetCommandPrompt($"{TypeName} Name")
        num_byLayer = gn.AddOption("ByLayer")
        num_byParent = gn.AddOption("ByParent")
        num_byDisplay = gn.AddOption("ByDisplay")
        Select Case gn.Get
          Case Rhino.Input.GetResult.Option
            Select Case gn.OptionIndex
              Case num_byLayer
                value = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
                Return GH_GetterResult.success
              Case num_byParent
                value = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent
                Return GH_GetterResult.success
              Case num_byDisplay
                value = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
                Return GH_GetterResult.success
            End Select
          Case Rhino.Input.GetResult.String
            ' Empty entries are dropped, so "255,,0,0" reads as three parts. Each part must fit a
            ' Byte (0 to 255), so "256,0,0" fails both numeric branches and falls through to the
            ' name lookup.
            Dim elements = gn.StringResult.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            Dim red As Byte
            Dim green As Byte
            Dim blue As Byte
            Dim alpha As Byte = 255
            If elements.Length = 3 AndAlso Byte.TryParse(elements(0), red) AndAlso Byte.TryParse(elements(1), green) AndAlso Byte.TryParse(elements(2), blue) Then
              ' Three parts give an opaque colour. For example, "255,128,0" yields R 255, G 128, B
              ' 0 with alpha 255.
              value = Drawing.Color.FromArgb(red, green, blue)
              Return GH_GetterResult.success
            ElseIf elements.Length = 4 AndAlso Byte.TryParse(elements(0), red) AndAlso Byte.TryParse(elements(1), green) AndAlso Byte.TryParse(elements(2), blue) AndAlso Byte.TryParse(elements(3), alpha) Then
              ' With four parts the last one is alpha, so "0,0,255,128" gives blue 255 with alpha
              ' 128.
              value = Drawing.Color.FromArgb(alpha, red, green, blue)
              Return GH_GetterResult.success
            Else
              ' FromName accepts known colour names only. An unknown name prints a message and the
              ' loop prompts again.
              Dim color = Drawing.Color.FromName(gn.StringResult)
              If color.IsKnownColor Then
                value = color
                Return GH_GetterResult.success
              Else
                Rhino.RhinoApp.WriteLine($"{TypeName} '{gn.StringResult}' is not a valid colour.")
              End If
            End If
          Case Else
            Return GH_GetterResult.cancel
        End Select
      End While
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompting for several values is not offered, so this always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The editor receives only the colours of object-sourced items. An empty parameter seeds it
    ''' with one white entry, while a parameter holding only layer, parent or display sources opens
    ''' it empty. On OK, every returned colour becomes an object-sourced value. Any other result
    ''' closes the form with no change.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As Data.GH_Structure(Of GH_ObjectDraftingColor)) As Boolean
      Dim doc As GUI.GH_DocumentEditor = Instances.DocumentEditor
      If doc Is Nothing Then Return False

      Dim BaseValue = New Types.GH_Colour(Drawing.Color.FromArgb(255, 255, 255))
      Dim BaseData = New Data.GH_Structure(Of Types.GH_Colour)

      Dim Color = Drawing.Color.FromArgb(255, 255, 255)

      If (PersistentData.Count > 0) Then
        For Each branch In PersistentData.Branches
          For Each item In branch
            If item.Source = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then
              BaseData.Append(New Types.GH_Colour(item.Value))
            End If
          Next
        Next
      Else
        BaseData.Append(New Types.GH_Colour(Drawing.Color.FromArgb(255, 255, 255)))
      End If

      Dim DataEditor As New GH_PersistentDataEditor()
      DataEditor.SetData(BaseData, BaseValue)

      GH_WindowsFormUtil.CenterFormOnCursor(DataEditor, True)
      DataEditor.Show(doc)

      doc.FormShepard.RegisterForm(DataEditor)
      doc.Canvas.ModifiersEnabled = False

      While True
        Select Case DataEditor.DialogResult
          Case DialogResult.None
            ' DoEvents keeps the canvas and the editor responsive while this method waits for
            ' DialogResult.
            Application.DoEvents()
          Case DialogResult.OK
            values.Clear()

            Dim data = DataEditor.GetData(Of Types.GH_Colour)()
            Dim updatedValue As New Data.GH_Structure(Of GH_ObjectDraftingColor)
            For Each branch In data.Branches
              For Each item In branch
                updatedValue.Append(New GH_ObjectDraftingColor(New GH_ObjectDraftingColor.Attributes With {.Source = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject, .Value = item.Value}))
              Next
            Next

            values.MergeStructure(updatedValue)

            doc.FormShepard.UnregisterForm(DataEditor)
            DataEditor.Close()
            doc.Canvas.ModifiersEnabled = True

            ' Setting the field to the object source makes the next menu build show the picker.
            comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject
            ' The undo record is taken before PersistentData is cleared, so undoing restores the
            ' previous values.
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()
            PersistentData.AppendRange(values)
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)

            Return True
          Case Else
            doc.FormShepard.UnregisterForm(DataEditor)
            DataEditor.Close()
            doc.Canvas.ModifiersEnabled = True

            Return False
        End Select
      End While
      Return False
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Not Instances.ActiveRhinoDoc Is Nothing Then
        MyBase.Menu_AppendPromptOne(menu)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' The source combo and the picker are offered only when no wires feed the parameter.
      If SourceCount = 0 Then

        Dim Label As New System.Windows.Forms.Label()
        Label.Font = menu.Font
        Label.ForeColor = menu.ForeColor
        Dim padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        Label.Padding = padding
        Label.Margin = padding
        Label.Text = "Colour Source"
        Label.Dock = System.Windows.Forms.DockStyle.Fill
        Label.TextAlign = Drawing.ContentAlignment.MiddleLeft

        Dim comboBox As New System.Windows.Forms.ComboBox()
        comboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        comboBox.Dock = System.Windows.Forms.DockStyle.Fill

        comboBox.Items.Add("By Layer")
        comboBox.Items.Add("By Parent")
        comboBox.Items.Add("By Display")
        comboBox.Items.Add("Other")

        ' The combo mirrors the stored source only when there is exactly one item, read at path
        ' {0} index 0. With zero or several items it shows "By Layer".
        If PersistentData.Count = 1 Then
          Select Case PersistentData.DataItem(New Data.GH_Path(0), 0).Source
            Case Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
              comboBox.SelectedIndex = 0
            Case Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent
              comboBox.SelectedIndex = 1
            Case Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
              comboBox.SelectedIndex = 2
            Case Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject
              comboBox.SelectedIndex = 3
            Case Else
          End Select
        Else
          comboBox.SelectedIndex = 0
        End If

        ' The handler is attached after the initial SelectedIndex is set, so opening the menu does
        ' not rewrite PersistentData.
        AddHandler comboBox.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged

        Dim TableLayout As New System.Windows.Forms.TableLayoutPanel()
        TableLayout.ColumnCount = 2
        TableLayout.RowCount = 1
        TableLayout.Height = comboBox.Height + 4
        TableLayout.Width = Global_Proc.UiAdjust(200)
        TableLayout.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        TableLayout.AutoSize = True
        TableLayout.Dock = System.Windows.Forms.DockStyle.Fill
        TableLayout.BackColor = SystemColors.Window
        TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.[Percent], 0.5F))
        TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.[Percent], 0.5F))
        TableLayout.Controls.Add(Label, 0, 0)
        TableLayout.Controls.Add(comboBox, 1, 0)
        GH_DocumentObject.Menu_AppendCustomItem(menu, TableLayout)


        ' The picker starts from the first item's colour when that item is object-sourced, and
        ' from red otherwise.
        Dim defautColor = Drawing.Color.FromArgb(255, 0, 0)
        If PersistentData.Count > 0 AndAlso PersistentData.DataItem(New Data.GH_Path(0), 0).Source = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then
          Dim abc = PersistentData.DataItem(New Data.GH_Path(0), 0).Value
          defautColor = abc
        End If

        ' The handler is detached while the picker is seeded, so setting its colour does not fire
        ' an edit.
        RemoveHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
        colorPicker.Colour = defautColor
        AddHandler colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
        colorPicker.Font = menu.Font
        ' Picker visibility follows the comboBoxSource field, not the index the combo displays.
        If comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If

        GH_DocumentObject.Menu_AppendCustomItem(menu, colorPicker)

      End If
      MyBase.Menu_AppendManageCollection(menu)
    End Sub

    ''' <summary>
    ''' Every colour change replaces the whole persistent set with one item built from
    ''' comboBoxSource. If that source is not the object source, the picked colour is not stored.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(sender As Object, e As EventArgs)
      Dim cp = TryCast(sender, GH_ColourPicker)
      If cp IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        Dim attrs As GH_ObjectDraftingColor.Attributes = GetAttributeFromSource(comboBoxSource)
        PersistentData.Append(New GH_ObjectDraftingColor(attrs))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Forwards a picker event to the ColourEventHandler delegate held in the picker's Tag, but
    ''' only when the Tag holds that delegate type.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)

      Dim picker As GH_ColourPicker = CType(sender, GH_ColourPicker)
      If picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler Then
        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If

    End Sub

    Dim comboBoxSource As Rhino.DocObjects.ObjectPlotColorSource

    ''' <summary>
    ''' Indices 0 to 3 map to layer, parent, display and object. Any other index leaves
    ''' comboBoxSource unchanged. The picker is then shown or hidden, and the persistent set is
    ''' replaced with one item. Choosing "Other" stores the colour the picker currently shows.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim cb = CType(sender, System.Windows.Forms.ComboBox)
      If cb IsNot Nothing Then

        Select Case cb.SelectedIndex
          Case 0
            comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
          Case 1
            comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent
          Case 2
            comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
          Case 3
            comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject
        End Select

        If comboBoxSource = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then
          colorPicker.Height = colorPicker.DesiredHeight
          colorPicker.Show()
        Else
          colorPicker.Hide()
          colorPicker.Height = 0
        End If

        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        Dim attrs As GH_ObjectDraftingColor.Attributes = GetAttributeFromSource(comboBoxSource)
        PersistentData.Append(New GH_ObjectDraftingColor(attrs))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)

      End If

    End Sub

    ''' <summary>
    ''' The colour stays Nothing for the layer, parent and display sources. Only the object source
    ''' copies the picker's current colour.
    ''' </summary>
    Private Function GetAttributeFromSource(source As Rhino.DocObjects.ObjectPlotColorSource) As GH_ObjectDraftingColor.Attributes
      Dim attrs As New GH_ObjectDraftingColor.Attributes With {
       .Source = source,
       .Value = Nothing
       }
      Select Case source
        Case Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromObject
          attrs.Value = colorPicker.Colour
      End Select
      Return attrs
    End Function

    ''' <summary>
    ''' Left empty so that the manage item is added only by the direct base call in
    ''' Menu_AppendPromptMore.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
