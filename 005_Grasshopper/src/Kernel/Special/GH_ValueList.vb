Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A list of named preset values; the selected items flow out of the object.
  ''' </summary>
  Public Class GH_ValueList
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_StateAwareObject

    ''' <summary>
    ''' List order is what index-based selection, the state string and the item chunks in a file all
    ''' follow.
    ''' </summary>
    Private ReadOnly m_items As New List(Of GH_ValueListItem)
    ''' <summary>
    ''' New lists start in drop-down mode; Read falls back to the same mode when the file has no
    ''' mode stored.
    ''' </summary>
    Private m_mode As GH_ValueListMode = GH_ValueListMode.DropDown

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Value List", "List", "Provides a list of preset values to choose from", "Params", "Input"))
      ' There are four default items with the first one selected, so a new list outputs one value.
      m_items.Add(New GH_ValueListItem("One", "1"))
      m_items.Add(New GH_ValueListItem("Two", "2"))
      m_items.Add(New GH_ValueListItem("Three", "3"))
      m_items.Add(New GH_ValueListItem("Four", "4"))
      m_items(0).Selected = True
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ValueListAttributes(Me)
    End Sub

#Region "items"
    ''' <summary>
    ''' Gets the items of the list.
    ''' </summary>
    Public ReadOnly Property ListItems As List(Of GH_ValueListItem)
      Get
        ' This returns the live list, not a copy, so changes made through it affect the output on
        ' the next solution.
        Return m_items
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets how the list is shown and picked from. Only a check list can have more than
    ''' one item selected.
    ''' </summary>
    Public Property ListMode As GH_ValueListMode
      Get
        Return m_mode
      End Get
      Set(value As GH_ValueListMode)
        m_mode = value
        ' Leaving check-list mode keeps only the first selected item. If none was selected, first
        ' is Nothing and every item ends up cleared. Switching to CheckList leaves the selection
        ' as it is.
        If m_mode <> GH_ValueListMode.CheckList Then
          Dim first As GH_ValueListItem = FirstSelectedItem
          For Each item As GH_ValueListItem In m_items
            item.Selected = item Is first
          Next
        End If
      End Set
    End Property

    Public ReadOnly Property SelectedItems As List(Of GH_ValueListItem)
      Get
        ' A new list is built on each call, in list order.
        Return m_items.Where(Function(item) item.Selected).ToList()
      End Get
    End Property

    Public ReadOnly Property FirstSelectedItem As GH_ValueListItem
      Get
        ' This is Nothing when no item is selected.
        Return m_items.FirstOrDefault(Function(item) item.Selected)
      End Get
    End Property

    ''' <summary>
    ''' Selects the item at index. In a check list the item is added to the selection,
    ''' otherwise it becomes the only selected item.
    ''' </summary>
    Public Sub SelectItem(index As Integer)
      ' Out-of-range indices are ignored rather than raising an error.
      If index < 0 OrElse index >= m_items.Count Then Return
      If m_mode = GH_ValueListMode.CheckList Then
        m_items(index).Selected = True
      Else
        For i As Integer = 0 To m_items.Count - 1
          m_items(i).Selected = (i = index)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Flips the selection of the item at index in a check list.
    ''' </summary>
    Public Sub ToggleItem(index As Integer)
      If index < 0 OrElse index >= m_items.Count Then Return
      If m_mode = GH_ValueListMode.CheckList Then
        m_items(index).Selected = Not m_items(index).Selected
      Else
        ' Outside check lists, toggling acts like selecting, so clicking the already selected item
        ' leaves it selected.
        SelectItem(index)
      End If
    End Sub

    ''' <summary>
    ''' Selects the item after the current one, wrapping around at the end.
    ''' </summary>
    Public Sub NextItem()
      If m_items.Count = 0 Then Return
      Dim first As GH_ValueListItem = FirstSelectedItem
      ' With 4 items and index 3 selected, (3 + 1) Mod 4 gives 0. With none selected, the first
      ' item is chosen. In a check list, SelectItem adds to the selection, so this adds the
      ' following item instead of moving to it.
      SelectItem(If(first Is Nothing, 0, (m_items.IndexOf(first) + 1) Mod m_items.Count))
    End Sub
#End Region

#Region "solution"
    Protected Overrides Sub CollectVolatileData_Custom()
      ' The output is rebuilt from the current selection on every solution.
      m_data.Clear()
      ' In the other modes, a list with items and no selection gets its first item selected here,
      ' so it outputs one value. A check list may output nothing.
      If m_mode <> GH_ValueListMode.CheckList AndAlso FirstSelectedItem Is Nothing AndAlso m_items.Count > 0 Then
        m_items(0).Selected = True
      End If
      For Each item As GH_ValueListItem In m_items
        If Not item.Selected Then Continue For
        Dim value As IGH_Goo = item.Value
        If value Is Nothing Then
          ' An item whose value is Nothing adds an error message and is left out, while the
          ' remaining selected items still flow out.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("The expression of item '{0}' could not be evaluated", item.Name))
          Continue For
        End If
        ' Every selected value goes into the single branch {0}, in list order.
        m_data.Append(value.Duplicate(), New GH_Path(0))
      Next
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property
#End Region

#Region "state"
    ''' <summary>
    ''' The state is the selection, one character per item ('Y' or 'N').
    ''' </summary>
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' For example, four items with the second one selected give "NYNN".
      Return New String(m_items.Select(Function(item) If(item.Selected, "Y"c, "N"c)).ToArray())
    End Function
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      If state Is Nothing Then Return
      ' A shorter state only sets the leading items and leaves the rest as they were. Extra
      ' characters beyond the item count are ignored, and any character other than 'Y' deselects.
      For i As Integer = 0 To Math.Min(state.Length, m_items.Count) - 1
        m_items(i).Selected = (state(i) = "Y"c)
      Next
      ' The solution is expired so the output is collected again from the restored selection.
      ExpireSolution(False)
    End Sub
#End Region

#Region "properties"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{00027467-0D24-4fa7-B178-8DC0AC5F42EC}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueList_24x24
      End Get
    End Property
#End Region

#Region "serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The mode is stored as an Integer, and each item goes into a chunk named "ListItem" with
      ' its index; Read looks the chunks up by the same name and index.
      writer.SetInt32("ListMode", CInt(m_mode))
      writer.SetInt32("ListCount", m_items.Count)
      For i As Integer = 0 To m_items.Count - 1
        m_items(i).Write(writer.CreateChunk("ListItem", i))
      Next
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim mode As Integer = CInt(GH_ValueListMode.DropDown)
      reader.TryGetInt32("ListMode", mode)
      m_mode = CType(mode, GH_ValueListMode)
      ' Existing items, including the constructor's defaults, are cleared before reading. A file
      ' without "ListCount" therefore yields an empty list.
      m_items.Clear()
      Dim count As Integer = 0
      reader.TryGetInt32("ListCount", count)
      For i As Integer = 0 To count - 1
        Dim chunk As GH_IReader = reader.FindChunk("ListItem", i)
        ' Missing chunks are skipped, so the list can end up shorter than the stored count, with
        ' the later items moving to lower indices.
        If chunk Is Nothing Then Continue For
        Dim item As New GH_ValueListItem()
        item.Read(chunk)
        m_items.Add(item)
      Next
      Return MyBase.Read(reader)
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Canvas attributes of a value list: the nickname and the selected item, which is picked
  ''' from a menu (or stepped to the next item in cycle and sequence modes) with a click.
  ''' </summary>
  Public Class GH_ValueListAttributes
    Inherits GH_Attributes(Of GH_ValueList)

    ''' <summary>
    ''' These hold the name box and the value box. They are shrunk by 2 units after Bounds is taken
    ''' from them, so they sit inset inside the outer capsule.
    ''' </summary>
    Private m_name As RectangleF
    Private m_value As RectangleF

    Public Sub New(owner As GH_ValueList)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Private Function ValueText() As String
      Dim names As List(Of String) = Owner.SelectedItems.Select(Function(item) item.Name).ToList()
      If names.Count = 0 Then Return "<none>"
      Return String.Join(", ", names)
    End Function

    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)
      Dim nameWidth As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted) + 16
      ' The name box is the nickname width plus 16. The value box is the text width plus 24, but
      ' at least 60; for example, text 20 units wide still gives a 60-unit box.
      Dim valueWidth As Integer = Math.Max(60, GH_FontServer.StringWidth(ValueText(), GH_FontServer.StandardAdjusted) + 24)
      m_name = New RectangleF(Pivot, New Size(nameWidth, 22))
      m_value = New RectangleF(m_name.Right, m_name.Top, valueWidth, m_name.Height)
      ' Bounds is taken before the boxes are inflated inward, so the outer capsule covers both
      ' boxes at full size.
      Bounds = RectangleF.Union(m_name, m_value)
      m_name.Inflate(-2.0F, -2.0F)
      m_value.Inflate(-2.0F, -2.0F)
    End Sub

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Only a left press inside the value box is handled here; presses elsewhere fall through to
      ' the base, for dragging and selection.
      If e.Button = MouseButtons.Left AndAlso m_value.Contains(e.CanvasLocation) Then
        Select Case Owner.ListMode
          Case GH_ValueListMode.Cycle, GH_ValueListMode.Sequence
            ' Cycle and sequence modes step to the next item straight away. The undo event is
            ' recorded before the change so undo restores the previous selection.
            Owner.RecordUndoEvent("Select value")
            Owner.NextItem()
            Owner.ExpireSolution(True)
          Case Else
            Dim menu As New ToolStripDropDownMenu()
            For i As Integer = 0 To Owner.ListItems.Count - 1
              ' The loop variable is copied so each click handler keeps its own item index.
              Dim index As Integer = i
              ' Each entry is checked if its item is selected. A click toggles that item in a
              ' check list and selects only it in the other modes, through ToggleItem.
              Dim menuItem As New ToolStripMenuItem(Owner.ListItems(i).Name) With {.Checked = Owner.ListItems(i).Selected}
              AddHandler menuItem.Click, Sub()
                                           Owner.RecordUndoEvent("Select value")
                                           Owner.ToggleItem(index)
                                           Owner.ExpireSolution(True)
                                         End Sub
              menu.Items.Add(menuItem)
            Next
            menu.Show(sender, e.ControlLocation)
        End Select
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      If channel <> GH_CanvasChannel.Objects Then Return
      ' Drawing is skipped when Bounds, grown by 10, is outside the visible viewport.
      If Not canvas.Viewport.IsVisible(Bounds, 10.0F) Then Return

      ' This style is used only for the nickname's text colour.
      Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)
      Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
      capsule.AddOutputGrip(OutputGrip.Y)
      capsule.Render(graphics, Selected, Owner.Locked, True)
      capsule.Dispose()

      ' The nickname is drawn only when the zoom fade gives it a visible alpha and it is not
      ' empty; its alpha follows the zoom fade.
      If GH_Canvas.ZoomFadeLow > 0 AndAlso Owner.NickName.Length > 0 Then
        Dim brush As New SolidBrush(Color.FromArgb(GH_Canvas.ZoomFadeLow, style.Text))
        graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, brush, m_name, GH_TextRenderingConstants.CenterCenter)
        brush.Dispose()
      End If

      Dim box As GH_Capsule = GH_Capsule.CreateCapsule(m_value, GH_Palette.White, 1, 0)
      box.Font = GH_FontServer.StandardAdjusted
      box.TextOrientation = GH_Orientation.horizontal_center
      ' The value box shows the same text that Layout measured, so the box width matches it.
      box.Text = ValueText()
      box.Render(graphics, False, Owner.Locked, False)
      box.Dispose()
    End Sub
  End Class
End Namespace
