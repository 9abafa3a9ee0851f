' Defines three hidden Grasshopper parameters that hold object display colours, object display
' modes and object visibility attributes, and each accepts raw input through PreferredCast from
' its matching Attributes type. The colour parameter prompts on the Rhino command line for a
' source option or a typed colour. Its context menu holds a source combo box and one reused colour
' picker, and both rewrite persistent data through GetAttributeFromIndex based on the shared
' comboBoxSource field. The display-mode parameter fills a multi-select list with assignable Rhino
' display modes and stores the selection. Each edit made from a menu or the collection editor
' records an undo event, clears persistent data, appends the new values, raises an object-changed
' event and expires the solution, in that order.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.FileIO
Imports Rhino.Render
Imports Rhino.DocObjects
Imports Rhino.Input

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of GH_ObjectDisplayColor)

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{3653CF51-4FA3-473B-B742-746C59A33796}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayColor_24x24
      End Get
    End Property
    ''' <summary>
    ''' The picker is created once per parameter instance and reused by every menu this parameter
    ''' builds. It starts hidden at zero height so it takes no space until the source becomes
    ''' Object. Its handler is attached here only once, and the menu code detaches it briefly when
    ''' loading a stored colour. Red is the colour stored if the user switches to Other before
    ''' picking anything.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Colour", "Display Colour", "Contains a collection of object display colours", "Params", "Objects"))
      Me.comboBoxSource = ObjectColorSource.ColorFromLayer
      Me.colorPicker.BackColor = Drawing.SystemColors.Window
      Me.colorPicker.Padding = New Padding(Global_Proc.UiAdjust(10))
      Me.colorPicker.Width = Global_Proc.UiAdjust(200)
      Me.colorPicker.Colour = Drawing.Color.Red
      Me.colorPicker.Hide()
      Me.colorPicker.Height = 0
      AddHandler Me.colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
    End Sub
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDisplayColor
      ' TryCast yields Nothing for anything that is not an Attributes instance. A successful
      ' result is turned into GH_ObjectDisplayColor through that type's conversion from
      ' Attributes.
      Return TryCast(data, GH_ObjectDisplayColor.Attributes)
    End Function
    ''' <summary>
    ''' The prompt repeats until it gets a valid answer or a non-string, non-option result. An
    ''' option index that matches none of the three sources falls through the Select and the prompt
    ''' runs again. An invalid string prints a message and also loops.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDisplayColor) As GH_GetterResult
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return GH_GetterResult.cancel
      Do While (True)
        Dim gs As New Rhino.Input.Custom.GetString()
        gs.SetCommandPrompt(Me.TypeName + " Name")
        Dim iByLayer As Integer = gs.AddOption("ByLayer")
        Dim iByParent As Integer = gs.AddOption("ByParent")
        Dim iByMat As Integer = gs.AddOption("ByMaterial")

        Select Case gs.Get()
          Case GetResult.Option
            Dim i As Integer = gs.OptionIndex()
            If (i = iByLayer) Then
              value = CType(ObjectColorSource.ColorFromLayer, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            ElseIf (i = iByParent) Then
              value = CType(ObjectColorSource.ColorFromParent, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            ElseIf (i = iByMat) Then
              value = CType(ObjectColorSource.ColorFromMaterial, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            End If
          Case GetResult.String
            Dim ans As String() = gs.StringResult().Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            ' VB array bounds are inclusive, so this holds four bytes: red, green, blue and an
            ' alpha preset to 255.
            Dim vals(3) As Byte
            vals(3) = 255
            ' Byte.TryParse rejects values outside 0 to 255, so "300,0,0" fails both forms and
            ' falls through to the name lookup. Surrounding spaces are accepted, so "255, 0, 0"
            ' parses.
            Dim parsedOK As Boolean = If((ans.Length = 3 AndAlso Byte.TryParse(ans(0), vals(0)) AndAlso Byte.TryParse(ans(1), vals(1)) AndAlso Byte.TryParse(ans(2), vals(2))), True, False)
            If (parsedOK) Then
              value = CType(Drawing.Color.FromArgb(vals(0), vals(1), vals(2)), GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            End If
            ' The four-value form takes alpha last. "255,0,0,128" becomes FromArgb(128,255,0,0),
            ' which is half-transparent red.
            parsedOK = If((ans.Length = 4 AndAlso Byte.TryParse(ans(0), vals(0)) AndAlso Byte.TryParse(ans(1), vals(1)) AndAlso Byte.TryParse(ans(2), vals(2)) AndAlso Byte.TryParse(ans(3), vals(3))), True, False)
            If (parsedOK) Then
              value = CType(Drawing.Color.FromArgb(vals(3), vals(0), vals(1), vals(2)), GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            End If
            ' FromName returns a colour for any string, so only IsKnownColor tells a real name
            ' apart from nonsense.
            Dim c As Drawing.Color = Drawing.Color.FromName(gs.StringResult())
            If (c.IsKnownColor) Then
              value = CType(c, GH_ObjectDisplayColor)
              Return GH_GetterResult.success
            End If
            RhinoApp.WriteLine(String.Format("{0} '{1}' is not a valid colour.", Me.TypeName, gs.StringResult()))
          ' Cancel, nothing or any other getter result ends the loop, and the method returns
          ' cancel.
          Case Else
            Exit Do
        End Select
      Loop
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Multi-value command-line prompting is not offered, so this always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Opens the generic persistent data editor on plain GH_Colour values. It is seeded only from
    ''' entries whose source is Object, so ByLayer, ByParent and ByMaterial entries are dropped.
    ''' With existing data but no Object entries, the editor opens empty. With no data at all, it
    ''' opens with one white colour.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(ByVal values As GH_Structure(Of GH_ObjectDisplayColor)) As Boolean
      Dim doc_editor As GH_DocumentEditor = Instances.DocumentEditor
      If (doc_editor Is Nothing) Then Return False
      Dim sampleObject As New GH_Colour(Drawing.Color.FromArgb(255, 255, 255))
      Dim start As New GH_Structure(Of GH_Colour)()
      Dim col As Drawing.Color = Drawing.Color.FromArgb(255, 255, 255)
      If (Me.PersistentData.Count() > 0) Then
        For Each branch As List(Of GH_ObjectDisplayColor) In Me.PersistentData.Branches
          For Each value As GH_ObjectDisplayColor In branch
            If (value.Source = ObjectColorSource.ColorFromObject) Then start.Append(New GH_Colour(value.Value))
          Next
        Next
      Else
        start.Append(New GH_Colour(Drawing.Color.FromArgb(255, 255, 255)))
      End If
      Dim dialog_colour_picker As New GH_PersistentDataEditor()
      dialog_colour_picker.SetData(start, sampleObject)
      GH_WindowsFormUtil.CenterFormOnCursor(dialog_colour_picker, True)
      ' The editor is shown modeless and registered with the document editor. Canvas modifiers are
      ' turned off until the form is closed on either exit path below.
      dialog_colour_picker.Show(doc_editor)
      doc_editor.FormShepard.RegisterForm(dialog_colour_picker)
      doc_editor.Canvas.ModifiersEnabled = False
      ' DialogResult is polled while the form is open. DoEvents keeps the modeless form responsive
      ' and returns to this loop until the user sets a result.
      Do While (True)
        Select Case dialog_colour_picker.DialogResult
          Case DialogResult.None
            Application.DoEvents()
          Case DialogResult.OK
            values.Clear()
            Dim point_data As GH_Structure(Of GH_Colour) = dialog_colour_picker.GetData(Of GH_Colour)()
            Dim colors As New GH_Structure(Of GH_ObjectDisplayColor)()
            For Each branch As List(Of GH_Colour) In point_data.Branches
              For Each item As GH_Colour In branch
                ' Every edited colour becomes an Object-sourced entry. Items are appended without
                ' a path, so the editor's branch layout is not kept.
                colors.Append(New GH_ObjectDisplayColor(New GH_ObjectDisplayColor.Attributes With {.Source = ObjectColorSource.ColorFromObject, .Value = item.Value}))
              Next
            Next
            values.MergeStructure(colors)
            doc_editor.FormShepard.UnregisterForm(dialog_colour_picker)
            dialog_colour_picker.Close()
            doc_editor.Canvas.ModifiersEnabled = True
            ' Switching the field to Object keeps the combo and picker consistent with the data
            ' just stored the next time the menu is built.
            Me.comboBoxSource = ObjectColorSource.ColorFromObject
            RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
            Me.PersistentData.Clear()
            Me.PersistentData.AppendRange(values)
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
            Return True
          Case Else
            Exit Do
        End Select
      Loop
      ' Reached on Cancel or any result other than OK. The form is cleaned up and nothing is
      ' changed.
      doc_editor.FormShepard.UnregisterForm(dialog_colour_picker)
      dialog_colour_picker.Close()
      doc_editor.Canvas.ModifiersEnabled = True
      Return False
    End Function
    ''' <summary>
    ''' Command-line prompting needs an active Rhino document, so the item is left out without one.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    ''' <summary>
    ''' The source row and colour picker are added only when nothing is wired into the parameter.
    ''' The manage-collection item is added in either case. The base implementation is called here
    ''' because this class's own override is empty.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      If (Me.SourceCount = 0) Then
        Dim l As New Label()
        l.Font = menu.Font
        l.ForeColor = menu.ForeColor
        Dim p As New Padding(0, 0, 0, 0)
        l.Margin = p
        l.Padding = p
        l.Text = "Colour Source"
        l.Dock = DockStyle.Fill
        l.TextAlign = Drawing.ContentAlignment.MiddleLeft
        Dim c As New ComboBox()
        c.DropDownStyle = ComboBoxStyle.DropDownList
        c.Dock = DockStyle.Fill
        c.Items.Add("By Layer")
        c.Items.Add("By Parent")
        c.Items.Add("By Material")
        c.Items.Add("Other")
        ' With exactly one stored item, its source sets both the field and the combo. For any
        ' other count the combo shows By Layer and comboBoxSource is left as it was.
        If (Me.PersistentData.Count() = 1) Then
          ' DataItem with path {0} and index 0 reads the first item of the first branch.
          Me.comboBoxSource = Me.PersistentData.DataItem(New GH_Path(0), 0).Source
          Select Case Me.comboBoxSource
            Case ObjectColorSource.ColorFromLayer
              c.SelectedIndex = 0
            Case ObjectColorSource.ColorFromParent
              c.SelectedIndex = 1
            Case ObjectColorSource.ColorFromMaterial
              c.SelectedIndex = 2
            Case ObjectColorSource.ColorFromObject
              c.SelectedIndex = 3
          End Select
        Else
          c.SelectedIndex = 0
        End If

        ' The handler is attached only after SelectedIndex is set, so the initial selection does
        ' not rewrite persistent data.
        AddHandler c.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged


        Dim t As New TableLayoutPanel()
        t.ColumnCount = 2
        t.RowCount = 1
        t.Height = c.Height + 4
        t.Width = Global_Proc.UiAdjust(200)
        t.AutoSizeMode = AutoSizeMode.GrowAndShrink
        t.AutoSize = True
        t.Dock = DockStyle.Fill
        t.BackColor = Drawing.SystemColors.Window
        ' Both columns get the same percentage, so the label and combo split the row evenly.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.5F))
        t.Controls.Add(l, 0, 0)
        t.Controls.Add(c, 1, 0)
        Menu_AppendCustomItem(menu, t)

        Dim col As Drawing.Color = Drawing.Color.FromArgb(255, 0, 0)
        ' When the first stored item is Object-sourced, the picker shows that colour. The handler
        ' is detached while Colour is assigned so that loading the value cannot record an undo
        ' event or expire the solution.
        If (Me.PersistentData.Count() > 0 AndAlso Me.PersistentData.DataItem(New GH_Path(0), 0).Source = ObjectColorSource.ColorFromObject) Then
          Dim c_val As Drawing.Color = Me.PersistentData.DataItem(New GH_Path(0), 0).Value
          RemoveHandler Me.colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
          Me.colorPicker.Colour = c_val
          AddHandler Me.colorPicker.ColourChanged, AddressOf ColorPicker_ColorChanged
        End If

        Me.colorPicker.Font = menu.Font
        ' The picker is always added to the menu, even when hidden, so that a later combo change
        ' can reveal it by restoring its desired height.
        If (Me.comboBoxSource = ObjectColorSource.ColorFromObject) Then
          Me.colorPicker.Height = Me.colorPicker.DesiredHeight
          Me.colorPicker.Show()
        Else
          Me.colorPicker.Hide()
          Me.colorPicker.Height = 0
        End If
        Menu_AppendCustomItem(menu, Me.colorPicker)
      End If
      MyBase.Menu_AppendManageCollection(menu)
    End Sub
    ''' <summary>
    ''' Any picker change replaces all persistent data with a single item. If comboBoxSource is not
    ''' Object, the picked colour is not stored.
    ''' </summary>
    Private Sub ColorPicker_ColorChanged(ByVal sender As Object, ByVal e As EventArgs)
      If (Not TypeOf sender Is GH_ColourPicker) Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      Dim value As GH_ObjectDisplayColor.Attributes = GetAttributeFromIndex(Me.comboBoxSource)
      Me.PersistentData.Append(New GH_ObjectDisplayColor(value))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Forwards picker events to a ColourEventHandler kept in the picker's Tag. Nothing happens
    ''' when Tag holds anything else.
    ''' </summary>
    Private Shared Sub Menu_ColourPickerEventHandler(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      Dim picker As GH_ColourPicker = DirectCast(sender, GH_ColourPicker)
      If (picker.Tag IsNot Nothing AndAlso TypeOf picker.Tag Is GH_DocumentObject.ColourEventHandler) Then
        DirectCast(picker.Tag, GH_DocumentObject.ColourEventHandler).Invoke(picker, e)
      End If
    End Sub
    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim combo As ComboBox = DirectCast(sender, ComboBox)
      If combo IsNot Nothing Then
        ' Indices follow the order the items were added: 0 By Layer, 1 By Parent, 2 By Material, 3
        ' Other. For example, choosing Other sets the source to Object and stores the picker's
        ' current colour, which is red on a fresh parameter.
        Select Case (combo.SelectedIndex)
          Case 0
            Me.comboBoxSource = ObjectColorSource.ColorFromLayer
          Case 1
            Me.comboBoxSource = ObjectColorSource.ColorFromParent
          Case 2
            Me.comboBoxSource = ObjectColorSource.ColorFromMaterial
          Case 3
            Me.comboBoxSource = ObjectColorSource.ColorFromObject
        End Select

        If (Me.comboBoxSource = ObjectColorSource.ColorFromObject) Then
          Me.colorPicker.Height = Me.colorPicker.DesiredHeight
          Me.colorPicker.Show()
        Else
          Me.colorPicker.Hide()
          Me.colorPicker.Height = 0
        End If

        RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
        Me.PersistentData.Clear()

        Dim value As GH_ObjectDisplayColor.Attributes = GetAttributeFromIndex(Me.comboBoxSource)
        Me.PersistentData.Append(New GH_ObjectDisplayColor(value))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' Despite its name, this takes a source rather than an index. Only Object reads the picker's
    ''' colour. Every other source keeps the default Color structure, because layer, parent or
    ''' material supply the real colour.
    ''' </summary>
    Private Function GetAttributeFromIndex(ByVal source As ObjectColorSource) As GH_ObjectDisplayColor.Attributes
      Dim s As ObjectColorSource = source
      Dim c As Drawing.Color = New Drawing.Color()
      Select Case source
        Case ObjectColorSource.ColorFromObject
          c = Me.colorPicker.Colour
      End Select
      Return New GH_ObjectDisplayColor.Attributes() With {.Source = s, .Value = c}
    End Function
    ''' <summary>
    ''' Left empty so the base class does not add the manage item at its usual place.
    ''' Menu_AppendPromptMore adds it itself after the custom controls.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' This field is shared by the combo handler, the picker handler, the collection editor and
    ''' menu building. It decides whether the picker's colour is written into the data.
    ''' </summary>
    Private comboBoxSource As ObjectColorSource
    Private colorPicker As New GH_ColourPicker()

  End Class
  Public Class Param_ObjectDisplayMode
    Inherits GH_PersistentParam(Of GH_ObjectDisplayMode)

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{8aa197e1-20fc-4662-8c05-1474668d3636}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayMode_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Mode", "Display Mode", "Contains a collection of object display modes", "Params", "Objects"))
    End Sub
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectDisplayMode
      Return TryCast(data, GH_ObjectDisplayMode.Attributes)
    End Function
    ''' <summary>
    ''' A typed string ends the loop and is looked up by display-mode name. An unknown name cancels
    ''' instead of prompting again. The ByView option returns a ByDefaultView entry with no display
    ''' mode. A non-matching option loops, and any other result cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDisplayMode) As GH_GetterResult
      Dim gs As Rhino.Input.Custom.GetString
      Do While (True)
        gs = New Rhino.Input.Custom.GetString()
        ' Wireframe's local name is offered as the default string.
        gs.SetDefaultString(Rhino.Display.DisplayModeDescription.GetDisplayMode(Rhino.Display.DisplayModeDescription.WireframeId).LocalName)
        gs.SetCommandPrompt(Me.TypeName + " Name")
        Dim iByView As Integer = gs.AddOption("ByView")
        gs.AcceptNothing(True)

        Select Case gs.Get()
          Case GetResult.String
            Exit Do
          Case GetResult.Option
            If (gs.OptionIndex() = iByView) Then
              Dim val As New GH_ObjectDisplayMode.Attributes() With {.Source = RhinoActiveRenderDefaults._Source_ColorsAndMaterials.ByDefaultView, .Value = Nothing}
              value = New GH_ObjectDisplayMode(val)
              Return GH_GetterResult.success
            End If
          Case Else
            Return GH_GetterResult.cancel
        End Select
      Loop
      Dim dispMode As Rhino.Display.DisplayModeDescription = Rhino.Display.DisplayModeDescription.FindByName(gs.StringResult())
      If dispMode Is Nothing Then Return Grasshopper.Kernel.GH_GetterResult.cancel
      Dim val_ As New GH_ObjectDisplayMode.Attributes() With {.Source = RhinoActiveRenderDefaults._Source_ColorsAndMaterials.ByDisplayMode, .Value = dispMode}
      value = New GH_ObjectDisplayMode(val_)
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      If (Instances.ActiveRhinoDoc Is Nothing) Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' The list appears only when nothing is wired in and a Rhino document is active.
      If (Me.SourceCount <> 0 OrElse (Instances.ActiveRhinoDoc Is Nothing)) Then Return
      ' DisplayMember makes each entry show its DisplayName property. MultiExtended lets the user
      ' select several modes. At a UI scale of 1 the box is 200 by 100 pixels.
      Dim lb As New ListBox() With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(200.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(100.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler lb.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      Menu_AppendCustomItem(menu, lb)
      ' The list is filled after it is added to the menu. Its selection mirrors the stored data.
      RefreshList(lb)
    End Sub
    ''' <summary>
    ''' The handler is removed while the list is filled and selected so that the programmatic
    ''' selection does not overwrite persistent data. The first entry is always the ByDefaultView
    ''' choice, followed by each Rhino display mode that allows object assignment.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      Dim val As New GH_ObjectDisplayMode.Attributes() With {.Source = RhinoActiveRenderDefaults._Source_ColorsAndMaterials.ByDefaultView, .Value = Nothing}
      listBox.Items.Add(New GH_ObjectDisplayMode(val))
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      Dim descriptionCollection As Rhino.Display.DisplayModeDescription() = Rhino.Display.DisplayModeDescription.GetDisplayModes
      For j = 0 To descriptionCollection.Length - 1
        Dim m As Rhino.Display.DisplayModeDescription = descriptionCollection(j)
        If Not m.AllowObjectAssignment Then Continue For

        Dim theVal As New GH_ObjectDisplayMode.Attributes() With {.Source = RhinoActiveRenderDefaults._Source_ColorsAndMaterials.ByDisplayMode, .Value = m}
        listBox.Items.Add(New GH_ObjectDisplayMode(theVal))
      Next

      ' Each stored value is added to SelectedItems so that the current values appear selected
      ' when the menu opens.
      For Each itm In PersistentData.OfType(Of GH_ObjectDisplayMode)()
        listBox.SelectedItems.Add(itm)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' The whole selection, in list order, replaces persistent data. An empty selection leaves the
    ''' parameter with no persistent values.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If (listBox Is Nothing) Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      Me.PersistentData.Clear()
      Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ObjectDisplayMode)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Left empty, and Menu_AppendPromptMore does not call the base version, so this parameter's
    ''' menu has no manage-collection item.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class

  ''' <summary>
  ''' Only identity, icon, category and casting from GH_ObjectVisibility.Attributes are defined
  ''' here. Everything else comes from GH_ModelDataParam.
  ''' </summary>
  Public Class Param_ObjectVisibility
    Inherits GH_ModelDataParam(Of GH_ObjectVisibility)

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{7132AA5E-DB44-4AD4-AFBC-F5D9E424D254}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Visibility", "Visibility", "Contains a collection of object visibility attributes", "Params", "Visibility"))
    End Sub
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectVisibility
      Return TryCast(data, GH_ObjectVisibility.Attributes)
    End Function
  End Class
End Namespace
