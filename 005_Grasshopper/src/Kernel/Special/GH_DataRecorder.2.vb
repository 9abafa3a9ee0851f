' Records data arriving at a parameter across solutions and draws two canvas objects: the data
' recorder and a geometry pipeline filter. On each solution, GH_DataRecorder merges the collected
' input into a persistent record tree. It then trims each branch to a per-branch limit and
' replaces the outgoing data with a copy of the record. GH_DataRecorderAttributes lays out a
' record button, a name label and an erase button in one row, and tracks which button the mouse is
' over so that Render can show it. Erasing clears the record, sets a skip flag and expires the
' solution, so the next collection produces an empty output. GH_GeometryPipelineAttributes stacks
' four rows (title, layer, name, type); double clicks open text boxes for the layer and name
' filters or toggle the type filters on the owner.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Undo.Actions

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Canvas attributes for the data recorder. The three area rectangles are computed in Layout and
  ''' read by the tooltip, mouse and render handlers, so those handlers rely on Layout having run
  ''' first.
  ''' </summary>
  Public Class GH_DataRecorderAttributes
    Inherits GH_Attributes(Of GH_DataRecorder)

#Region "Members"

    ''' <summary>
    ''' Icons are loaded once per type and shared by every recorder on the canvas; both Render and
    ''' SetupTooltip use them.
    ''' </summary>
    Friend Shared ReadOnly m_iconRecordActive As Bitmap = My.Resources.Res_GUI.DataRecorder_RecordActive
    Friend Shared ReadOnly m_iconRecordInactive As Bitmap = My.Resources.Res_GUI.DataRecorder_RecordInactive
    Friend Shared ReadOnly m_iconClearActive As Bitmap = My.Resources.Res_GUI.DataRecorder_ClearActive
    Friend Shared ReadOnly m_iconClearInactive As Bitmap = My.Resources.Res_GUI.DataRecorder_ClearInactive

    ''' <summary>
    ''' Hover state: 0 means the mouse is over no button, 1 the record button, 2 the erase button.
    ''' RespondToMouseMove writes it and Render reads it.
    ''' </summary>
    Private m_mouseover As Integer

    ''' <summary>
    ''' Hit and draw areas of the row. The record and erase areas end up 4 pixels smaller than the
    ''' 24-pixel cells that determine Bounds.
    ''' </summary>
    Private m_recordArea As Rectangle
    Private m_nameArea As Rectangle
    Private m_eraseArea As Rectangle

#End Region

#Region "Properties"

    ''' <summary>
    ''' Hover starts cleared, so no highlight is drawn until a mouse move lands on a button.
    ''' </summary>
    Public Sub New(owner As GH_DataRecorder)
      MyBase.New(owner)
      m_mouseover = 0
    End Sub

#End Region

#Region "Setup"

    ''' <summary>
    ''' Places the row at Pivot. For example, if the nickname measures 30 pixels, the record cell is
    ''' 24 wide, the name cell 50 (30 + 20) and the erase cell 24, giving Bounds of 98 by 24.
    ''' </summary>
    Protected Overrides Sub Layout()
      ' Calculate text width.
      Dim textWidth As Integer = GH_FontServer.MeasureString(Owner.NickName, GH_FontServer.StandardAdjusted).Width

      ' Three little squares in a line.
      m_recordArea = New Rectangle(GH_Convert.ToPoint(Pivot), New Size(24, 24))
      ' The name cell starts where the record cell ends and adds 20 pixels of padding to the
      ' measured text width.
      m_nameArea = New Rectangle(m_recordArea.Right, m_recordArea.Top, textWidth + 20, m_recordArea.Height)
      m_eraseArea = New Rectangle(m_nameArea.Right, m_nameArea.Top, 24, 24)

      ' The cells are contiguous on one row, so the union of the two outer cells spans all three.
      Dim bounds_ As Rectangle = Rectangle.Union(m_recordArea, m_eraseArea)

      Bounds = bounds_

      ' Deflate buttons to compensate for differences in width.
      m_recordArea.Inflate(-2, -2)
      m_eraseArea.Inflate(-2, -2)
    End Sub

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Areas are tested as record, erase, then name. A point on a button's 2-pixel margin lies in
    ''' none of them and leaves the tooltip arguments untouched.
    ''' </summary>
    Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)
      Dim point As Point = GH_Convert.ToPoint(canvasPoint)
      If (m_recordArea.Contains(point)) Then
        e.Title = "数据记录器"
        e.Text = "开关数据记录行为."
        ' The description reports the state the button would switch away from if clicked.
        If (Owner.RecordData) Then
          e.Icon = m_iconRecordActive
          e.Description = "记录当前已启用"
        Else
          e.Icon = m_iconRecordInactive
          e.Description = "记录当前已禁用"
        End If
      ElseIf (m_eraseArea.Contains(point)) Then
        e.Title = "数据记录器"
        e.Text = "销毁全部记录的数据."
        e.Icon = m_iconClearActive
      ElseIf (m_nameArea.Contains(point)) Then
        MyBase.SetupTooltip(canvasPoint, e)
      End If
    End Sub

    ''' <summary>
    ''' Hover is tracked only while no mouse button is held. Capture keeps mouse moves routed here
    ''' while over a button; Release hands them back once the pointer leaves both buttons.
    ''' </summary>
    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim point As Point = GH_Convert.ToPoint(e.CanvasLocation)
      If (e.Button = Windows.Forms.MouseButtons.None) Then
        Dim recordMouse As Boolean = m_recordArea.Contains(point)
        Dim eraseMouse As Boolean = m_eraseArea.Contains(point)

        If (recordMouse) Then
          ' The canvas is invalidated only when the hover state actually changes, which avoids a
          ' repaint on every mouse move inside the same button.
          If (m_mouseover <> 1) Then
            m_mouseover = 1
            sender.Invalidate()
          End If
          Return GH_ObjectResponse.Capture
        ElseIf (eraseMouse) Then
          If (m_mouseover <> 2) Then
            m_mouseover = 2
            sender.Invalidate()
          End If
          Return GH_ObjectResponse.Capture
        Else
          If (m_mouseover <> 0) Then
            m_mouseover = 0
            sender.Invalidate()
          End If
          Return GH_ObjectResponse.Release
        End If
      End If

      ' With a button held (for example while dragging the object), the base attributes handle the
      ' move.
      Return MyBase.RespondToMouseMove(sender, e)

    End Function

    ''' <summary>
    ''' Only left clicks on the two buttons are consumed; every other click falls through to the
    ''' base handler.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        Dim point As Point = GH_Convert.ToPoint(e.CanvasLocation)

        If (m_recordArea.Contains(point)) Then
          ' The undo event is registered before RecordData flips, the same order the context menu
          ' handler uses.
          If (Owner.RecordData) Then
            Owner.RecordUndoEvent("停止记录", New GH_DataRecorderRecordSettingUndoAction(Owner))
            Owner.RecordData = False
          Else
            Owner.RecordUndoEvent("开始记录", New GH_DataRecorderRecordSettingUndoAction(Owner))
            Owner.RecordData = True
          End If

          ' The canvas is repainted so the record icon reflects the new state. No solution is
          ' expired, so the output stays as it is until the next solution.
          sender.Invalidate()
          Return GH_ObjectResponse.Handled
        End If
        ' Erasing records no undo event. DestroyRecordedData clears the record and sets the skip
        ' flag. The forced re-solve then discards the incoming data once, so the output becomes
        ' empty instead of immediately re-recording the current input.
        If (m_eraseArea.Contains(point)) Then
          Owner.DestroyRecordedData()
          Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    ''' <summary>
    ''' The wires channel draws the incoming wires. The objects channel draws the capsule tinted by
    ''' the runtime message level, then the icons and the nickname faded by zoom.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)

        Case GH_CanvasChannel.Objects

          Dim capsule As GH_Capsule
          Select Case Owner.RuntimeMessageLevel
            Case GH_RuntimeMessageLevel.Warning
              capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Warning)
            Case GH_RuntimeMessageLevel.Error
              capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error)
            Case Else
              capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
          End Select
          ' Grips are placed at the vertical positions supplied by the base attributes.
          capsule.AddInputGrip(InputGrip.Y)
          capsule.AddOutputGrip(OutputGrip.Y)
          capsule.Render(graphics, Selected, Owner.Locked, Owner.Hidden)
          capsule.Dispose()

          ' The fade value runs from 0 to 255. At 0 the details are skipped entirely; otherwise it
          ' is scaled to an opacity, for example 128 / 255.0 gives about 0.5.
          Dim alpha As Integer = GH_Canvas.ZoomFadeLow
          If (alpha <= 0) Then Exit Sub

          ' A highlight box is drawn only behind the record button. The erase button signals hover
          ' by switching to its active icon instead.
          If (m_mouseover = 1) Then
            GH_GraphicsUtil.RenderHighlightBox(graphics, m_recordArea, 1)
          End If
          If (Owner.RecordData) Then
            GH_GraphicsUtil.RenderCenteredIcon(graphics, m_recordArea, m_iconRecordActive, alpha / 255.0)
          Else
            GH_GraphicsUtil.RenderCenteredIcon(graphics, m_recordArea, m_iconRecordInactive, alpha / 255.0)
          End If

          If (m_mouseover = 2) Then
            GH_GraphicsUtil.RenderCenteredIcon(graphics, m_eraseArea, m_iconClearActive, alpha / 255.0)
          Else
            GH_GraphicsUtil.RenderCenteredIcon(graphics, m_eraseArea, m_iconClearInactive, alpha / 255.0)
          End If

          canvas.SetSmartTextRenderingHint()
          ' The text colour comes from the Normal palette style even when the capsule is drawn
          ' with the Warning or Error palette.
          Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, Owner.Hidden)
          Dim sb As New SolidBrush(Color.FromArgb(alpha, style.Text))
          graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, sb, m_nameArea, GH_TextRenderingConstants.CenterCenter)
          sb.Dispose()

          ' Leaves the Select. The brush has already been disposed and nothing else is drawn.
          Exit Select

      End Select
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' A parameter that accumulates its collected data into a record instead of passing it straight
  ''' through, and that previews that data in viewports.
  ''' </summary>
  Public Class GH_DataRecorder
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_PreviewObject


#Region " Construction / Destruction "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("数据记录器", "Rec", "随时间记录数据", "Params", "Util"))
    End Sub

    ''' <summary>
    ''' Existing attributes are kept, so repeated calls do not reset the hover state or layout.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      If (m_attributes Is Nothing) Then
        m_attributes = New GH_DataRecorderAttributes(Me)
      End If
    End Sub

#End Region


#Region " Data Handling "

    ''' <summary>
    ''' Field holding the number of items to maintain. 
    ''' Negative values disable the datalimit.
    ''' </summary>
    Private m_dataLimit As Integer = -10

    ''' <summary>
    ''' Boolean flag indicating whether the next solution incoming data
    ''' is supposed to be ignored.
    ''' </summary>
    Private m_skipNext As Boolean = False

    ''' <summary>
    ''' Field that holds recording enabled bool.
    ''' </summary>
    Private m_recordData As Boolean = True

    ''' <summary>
    ''' Field holding the recorded data tree.
    ''' </summary>
    Private m_record As New GH_Structure(Of IGH_Goo)

    ''' <summary>
    ''' Appends the collected data to the record (unless the incoming data 
    ''' is to be skipped) and broadcasts the recorded data.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      ' Skip recording of incoming data if the flag is set and 
      ' clear the data tree.
      If (m_skipNext) Then
        ' The input tree is cleared and the flag reset, and the method returns without copying the
        ' record. The output is therefore empty for exactly one solution after an erase.
        m_data.Clear()
        m_skipNext = False
        Return
      End If

      ' If data recording is enabled, merge the internal buffer
      ' with the data recorded in m_record. If data recording is 
      ' disabled, the data recorder will continue to broadcast 
      ' the most recently recorded data tree
      If (m_recordData) Then
        ' When recording is off, the record is left unchanged and is still trimmed and output
        ' below, so the last recorded tree keeps being broadcast.
        m_record.MergeStructure(m_data)
      End If

      ' Sanity check the record.
      If (m_dataLimit > 0) Then
        ' Make sure every branch is no longer than the limit.
        For i As Integer = 0 To m_record.PathCount - 1
          Dim branch As List(Of IGH_Goo) = m_record.Branches(i)
          If (branch Is Nothing) Then Continue For
          ' A branch at or below the limit is left alone, since one exactly at the limit would
          ' remove zero items anyway.
          If (branch.Count < m_dataLimit) Then Continue For
          ' The oldest items at the front are removed, keeping the newest. For example, with a
          ' limit of 3 and a branch of 5 items, RemoveRange(0, 2) leaves the last 3.
          branch.RemoveRange(0, branch.Count - m_dataLimit)
        Next
      End If

      ' Finally, copy the recorded data to the outgoing data tree.
      m_data = m_record.ShallowDuplicate()
    End Sub

    ''' <summary>
    ''' Gets or sets the maximum number of items kept per branch.
    ''' Negative values disable the limit.
    ''' </summary>
    Public Property DataLimit As Integer
      Get
        ' The sign works as an on/off switch and the magnitude holds the count. The default of -10
        ' means the limit is disabled but becomes 10 when enabled from the menu.
        Return m_dataLimit
      End Get
      Set(value As Integer)
        ' No validation is done; any integer is stored and takes effect on the next solution.
        m_dataLimit = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether or not the collected data is recorded.
    ''' </summary>
    Public Property RecordData As Boolean
      Get
        Return m_recordData
      End Get
      Set(value As Boolean)
        ' Setting this only changes the field. Callers expire display or solution themselves.
        m_recordData = value
      End Set
    End Property

    ''' <summary>
    ''' Completely clears the internal data tree and skips the incoming 
    ''' data during the following solution.
    ''' </summary>
    Public Sub DestroyRecordedData()
      ' The record is emptied at once, but the outgoing data keeps its old contents until the next
      ' solution runs with the skip flag set.
      m_record.Clear()
      m_skipNext = True
    End Sub

#End Region


#Region "User Interface"

    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      ' The check mark mirrors RecordData at the moment the menu is built.
      GH_DocumentObject.Menu_AppendItem(menu, "记录数据(&R)", AddressOf Menu_RecordData, True, RecordData)

      Dim limitItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "记录限制(&R)")
      GH_DocumentObject.Menu_AppendItem(limitItem.DropDown, "启用数据限制(&E)", AddressOf Menu_EnableDataLimit, True, DataLimit > 0)
      ' The text box shows the absolute value, so a disabled limit of -10 still shows "10" and can
      ' be edited without seeing the sign.
      GH_DocumentObject.Menu_AppendTextItem(limitItem.DropDown, Math.Abs(DataLimit).ToString(), AddressOf Menu_DataLimitKeyDown, AddressOf Menu_DataLimitTextChanged, True)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      MyBase.AppendAdditionalMenuItems(menu)
    End Sub

    ''' <summary>
    ''' Toggles recording with undo, as the record button does, but expires only the display rather
    ''' than the solution.
    ''' </summary>
    Private Sub Menu_RecordData(sender As Object, e As EventArgs)
      If (RecordData) Then
        RecordUndoEvent("停止记录", New GH_DataRecorderRecordSettingUndoAction(Me))
        RecordData = False
        OnDisplayExpired(False)
      Else
        RecordUndoEvent("开始记录", New GH_DataRecorderRecordSettingUndoAction(Me))
        RecordData = True
        OnDisplayExpired(False)
      End If
    End Sub

    ''' <summary>
    ''' Both branches negate the limit and differ only in the undo name: 10 becomes -10 and -10
    ''' becomes 10. A limit of 0 stays 0 and remains disabled.
    ''' </summary>
    Private Sub Menu_EnableDataLimit(sender As Object, e As EventArgs)
      If (DataLimit > 0) Then
        RecordUndoEvent("禁用数据限制")
        DataLimit = -DataLimit
      Else
        RecordUndoEvent("启用数据限制")
        DataLimit = -DataLimit
      End If

      ' The solution is re-run so that a newly enabled limit trims the record immediately.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The edit is committed only on Enter, and only when the text parses and differs from the
    ''' current limit. A typed value is stored as is, so pressing Enter on the displayed "10" while
    ''' the limit is -10 stores 10 and enables the limit.
    ''' </summary>
    Private Sub Menu_DataLimitKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      If (e.KeyCode = Keys.Enter) Then
        Dim value As Integer
        If (GH_Convert.ToInt32(sender.Text, value, GH_Conversion.Both)) Then
          If (DataLimit <> value) Then
            RecordUndoEvent("更改数据限制")
            DataLimit = value
            ExpireSolution(True)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Gives colour feedback on whether the text parses, without changing any state.
    ''' </summary>
    Private Sub Menu_DataLimitTextChanged(sender As GH_MenuTextBox, text As String)
      Dim value As Integer
      If (GH_Convert.ToInt32(text, value, GH_Conversion.Both)) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

#End Region

#Region " Preview "

    ''' <summary>
    ''' Always reports itself as previewable. The clipping box and drawing are delegated to the base
    ''' parameter's preview helpers.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "De/serialization"

    ''' <summary>
    ''' Backing field for the IGH_PreviewObject Hidden flag, which the preview interface reads and
    ''' writes.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(Value As Boolean)
        m_hidden = Value
      End Set
    End Property

    ''' <summary>
    ''' The limit is written with its sign, so the enabled or disabled state survives a save and
    ''' reload.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("RecordData", RecordData)
      writer.SetInt32("DataLimit", DataLimit)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' TryGet calls leave the fields unchanged when a key is absent, so files without these keys
      ' keep the defaults of True and -10.
      reader.TryGetBoolean("RecordData", m_recordData)
      reader.TryGetInt32("DataLimit", m_dataLimit)

      Return MyBase.Read(reader)
    End Function

#End Region

    ''' <summary>
    ''' A GH_ObjectWrapper serves as the generic container when the base parameter needs a fresh
    ''' instance of T.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New GH_ObjectWrapper()
    End Function

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_DataRecorder_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As Kernel.GH_Exposure
      Get
        ' The two exposure flags are combined with a bitwise Or.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This fixed identifier ties saved documents to this type, so changing it would stop
        ' existing files from resolving the object.
        Return New Guid("{401AA475-997A-4139-991D-F980FFDCF908}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Attributes for the geometry pipeline: no input grip, a fixed 80-pixel height split into four
  ''' 20-pixel rows, and editable layer, name and type fields.
  ''' </summary>
  Public Class GH_GeometryPipelineAttributes
    Inherits GH_Attributes(Of GH_GeometryPipeline)

    ''' <summary>
    ''' Each type filter has an on and an off icon; Render picks one by testing the owner's
    ''' TypeFilter flags.
    ''' </summary>
    Friend Shared ReadOnly m_iconPointOn As Bitmap = My.Resources.Res_GUI.Filter_Point_20x20
    Friend Shared ReadOnly m_iconPointOff As Bitmap = My.Resources.Res_GUI.Filter_PointInactive_20x20
    Friend Shared ReadOnly m_iconCurveOn As Bitmap = My.Resources.Res_GUI.Filter_Curve_20x20
    Friend Shared ReadOnly m_iconCurveOff As Bitmap = My.Resources.Res_GUI.Filter_CurveInactive_20x20
    Friend Shared ReadOnly m_iconBrepOn As Bitmap = My.Resources.Res_GUI.Filter_Brep_20x20
    Friend Shared ReadOnly m_iconBrepOff As Bitmap = My.Resources.Res_GUI.Filter_BrepInactive_20x20
    Friend Shared ReadOnly m_iconMeshOn As Bitmap = My.Resources.Res_GUI.Filter_Mesh_20x20
    Friend Shared ReadOnly m_iconMeshOff As Bitmap = My.Resources.Res_GUI.Filter_MeshInactive_20x20

    ''' <summary>
    ''' Row rectangles are computed in Layout; the tag and field properties below derive their
    ''' sub-rectangles from them.
    ''' </summary>
    Private m_titleRegion As RectangleF
    Private m_layerRegion As RectangleF
    Private m_nameRegion As RectangleF
    Private m_typeRegion As RectangleF

    Public Sub New(owner As GH_GeometryPipeline)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
    End Sub

    ''' <summary>
    ''' Width is the largest of the tag width, the nickname, each filter text plus the tag width,
    ''' and 146, then 10 is added. For example, a layer filter 120 pixels wide gives 170, which
    ''' beats 146, so the final width is 180.
    ''' </summary>
    Protected Overrides Sub Layout()
      Dim width As Integer = TagWidth
      width = Math.Max(width, GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.Standard))
      width = Math.Max(width, GH_FontServer.StringWidth(Owner.LayerFilter, GH_FontServer.StandardItalic) + TagWidth)
      width = Math.Max(width, GH_FontServer.StringWidth(Owner.NameFilter, GH_FontServer.StandardItalic) + TagWidth)
      width = Math.Max(width, 146)

      width += 10

      Dim bounds_ As New RectangleF(Pivot, New Size(width, 80))

      Me.Bounds = bounds_

      ' Each row is a quarter of the 80-pixel height, so 20 pixels; each row starts at the
      ' previous row's bottom.
      m_titleRegion = New RectangleF(Bounds.X, Bounds.Y + 0.0F, Bounds.Width, Convert.ToInt32(Bounds.Height / 4.0F))
      m_layerRegion = New RectangleF(Bounds.X, m_titleRegion.Bottom, Bounds.Width, Convert.ToInt32(Bounds.Height / 4.0F))
      m_nameRegion = New RectangleF(Bounds.X, m_layerRegion.Bottom, Bounds.Width, Convert.ToInt32(Bounds.Height / 4.0F))
      m_typeRegion = New RectangleF(Bounds.X, m_nameRegion.Bottom, Bounds.Width, Convert.ToInt32(Bounds.Height / 4.0F))
    End Sub

    ''' <summary>
    ''' The tag is the left TagWidth pixels of a row, where the right-aligned label is drawn.
    ''' </summary>
    Private ReadOnly Property LayerRegionTag As RectangleF
      Get
        Dim _rec As RectangleF = m_layerRegion
        _rec.Width = TagWidth
        Return _rec
      End Get
    End Property

    ''' <summary>
    ''' The field is the rest of the row after the tag, inset 3 pixels on each side; it is both the
    ''' hit area and the text box bounds.
    ''' </summary>
    Private ReadOnly Property LayerRegionField As RectangleF
      Get
        Dim _rec As RectangleF = m_layerRegion
        _rec.X += TagWidth
        _rec.Width -= TagWidth
        _rec.Inflate(-3, 0)
        Return _rec
      End Get
    End Property

    Private ReadOnly Property NameRegionTag As RectangleF
      Get
        Dim _rec As RectangleF = m_nameRegion
        _rec.Width = TagWidth
        Return _rec
      End Get
    End Property

    Private ReadOnly Property NameRegionField As RectangleF
      Get
        Dim _rec As RectangleF = m_nameRegion
        _rec.X += TagWidth
        _rec.Width -= TagWidth
        _rec.Inflate(-3, 0)
        Return _rec
      End Get
    End Property

    Private ReadOnly Property TypeRegionTag As RectangleF
      Get
        Dim _rec As RectangleF = m_typeRegion
        _rec.Width = TagWidth
        Return _rec
      End Get
    End Property

    ''' <summary>
    ''' Type buttons sit side by side, each ButtonSize wide, starting TagWidth + TagOffset from the
    ''' left. With Bounds.X = 0: Point at 53, Curve at 77, Brep at 101, Mesh at 125, ending at 149.
    ''' The minimum width of 156 therefore fits all four. Any other type gets no shift and overlaps
    ''' the Point button.
    ''' </summary>
    Private ReadOnly Property TypeRegionField(type As Rhino.DocObjects.ObjectType) As RectangleF
      Get
        Dim _rec As RectangleF = m_typeRegion
        _rec.X += TagWidth + TagOffset
        _rec.Width = ButtonSize

        Select Case type
          Case Rhino.DocObjects.ObjectType.Point
            _rec.X += 0 * _rec.Width
          Case Rhino.DocObjects.ObjectType.Curve
            _rec.X += 1 * _rec.Width
          Case Rhino.DocObjects.ObjectType.Brep
            _rec.X += 2 * _rec.Width
          Case Rhino.DocObjects.ObjectType.Mesh
            _rec.X += 3 * _rec.Width
        End Select

        Return _rec
      End Get
    End Property

    Public Const TagWidth As Integer = 50
    Public Const TagOffset As Single = 3.0F
    Public Const ButtonSize As Integer = 24

    ''' <summary>
    ''' Title and icon are set for every point; the text depends on the region, tested as layer,
    ''' name, then each type button.
    ''' </summary>
    Public Overrides Sub SetupTooltip(point As PointF, e As GUI.GH_TooltipDisplayEventArgs)
      e.Title = "几何体管道"
      e.Icon = Owner.Icon_24x24

      If (LayerRegionField.Contains(point)) Then
        e.Text = "双击以更改图层过滤"
        e.Description = "过滤区分大小写." & Environment.NewLine & _
                        "允许使用以下通配符:" & Environment.NewLine & _
                        "? (任意单个字符)" & Environment.NewLine & _
                        "* (任意数量字符)" & Environment.NewLine & _
                        "# (任意单个数字[0-9])" & Environment.NewLine & _
                        "[字符] (任意单个中括号中的字符)" & Environment.NewLine & _
                        "[!字符] (任意单个中括号外的字符)"
      ElseIf (NameRegionField.Contains(point)) Then
        e.Text = "双击以更改名称过滤"
        e.Description = "过滤区分大小写." & Environment.NewLine & _
                        "允许使用以下通配符:" & Environment.NewLine & _
                        "? (任意单个字符)" & Environment.NewLine & _
                        "* (任意数量字符)" & Environment.NewLine & _
                        "# (任意单个数字[0-9])" & Environment.NewLine & _
                        "[字符] (任意单个中括号中的字符)" & Environment.NewLine & _
                        "[!字符] (任意单个中括号外的字符)"
      ElseIf (TypeRegionField(Rhino.DocObjects.ObjectType.Point).Contains(point)) Then
        e.Text = "双击以切换点类型过滤"
      ElseIf (TypeRegionField(Rhino.DocObjects.ObjectType.Curve).Contains(point)) Then
        e.Text = "双击以切换曲线类型过滤"
      ElseIf (TypeRegionField(Rhino.DocObjects.ObjectType.Brep).Contains(point)) Then
        e.Text = "双击以切换brep类型过滤"
      ElseIf (TypeRegionField(Rhino.DocObjects.ObjectType.Mesh).Contains(point)) Then
        e.Text = "双击以切换网格类型过滤"
      Else
        MyBase.SetupTooltip(point, e)
      End If

    End Sub

    ''' <summary>
    ''' Below 0.6 zoom, double clicks go to the base handler. Render shows the fields from 0.5, so
    ''' between 0.5 and 0.6 they are visible but not editable this way.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GUI.Canvas.GH_Canvas, e As GUI.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
      If (sender.Viewport.Zoom < 0.6) Then
        Return MyBase.RespondToMouseDoubleClick(sender, e)
      End If

      If (LayerRegionField.Contains(e.CanvasLocation)) Then
        Dim inputBox As New LayerInputBox(Me)
        ' The canvas-to-control matrix places the text box over the field's screen position at the
        ' current zoom and pan.
        inputBox.ShowTextInputBox(sender, Owner.LayerFilter, True, True, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl))
        Return GH_ObjectResponse.Handled
      End If
      If (NameRegionField.Contains(e.CanvasLocation)) Then
        Dim inputBox As New NameInputBox(Me)
        inputBox.ShowTextInputBox(sender, Owner.NameFilter, True, True, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl))
        Return GH_ObjectResponse.Handled
      End If

      If (TypeRegionField(Rhino.DocObjects.ObjectType.Point).Contains(e.CanvasLocation)) Then
        ' Each type button toggles its filter on the owner; the owner decides how to record the
        ' change and update.
        Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Point)
        Return GH_ObjectResponse.Handled
      End If
      If (TypeRegionField(Rhino.DocObjects.ObjectType.Curve).Contains(e.CanvasLocation)) Then
        Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Curve)
        Return GH_ObjectResponse.Handled
      End If
      If (TypeRegionField(Rhino.DocObjects.ObjectType.Brep).Contains(e.CanvasLocation)) Then
        Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Brep)
        Return GH_ObjectResponse.Handled
      End If
      If (TypeRegionField(Rhino.DocObjects.ObjectType.Mesh).Contains(e.CanvasLocation)) Then
        Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Mesh)
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas, graphics As System.Drawing.Graphics, channel As GUI.Canvas.GH_CanvasChannel)
      If (channel = GH_CanvasChannel.Objects) Then

        Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Normal)
        capsule.AddOutputGrip(OutputGrip.Y)
        ' The capsule has only an output grip, matching HasInputGrip returning False.
        capsule.SetJaggedEdges(True, False)
        capsule.Render(graphics, Selected, Owner.Locked, Owner.Hidden)

        If (canvas.Viewport.Zoom >= 0.5F) Then

          ' Crisp text is used only at exactly 100% zoom; any other zoom at or above 0.5 uses
          ' smooth text.
          If (canvas.Viewport.Zoom = 1.0F) Then
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
          Else
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
          End If

          Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(capsule.Palette, Selected, Owner.Locked, Owner.Hidden)
          Dim font As Font = GH_FontServer.StandardAdjusted
          Dim col As Color = style.Text
          ' The text colour fades in as zoom rises from 0.5 to 0.8, so the rows appear gradually
          ' instead of popping in at 0.5.
          col = GH_GraphicsUtil.FadeColour(0.5, 0.8, canvas.Viewport.Zoom, col)

          Dim sb As New SolidBrush(col)

          graphics.DrawString(Owner.NickName, font, sb, m_titleRegion, GH_TextRenderingConstants.CenterCenter)

          GH_GraphicsUtil.EtchFadingHorizontal(graphics, Convert.ToInt32(m_titleRegion.X), Convert.ToInt32(m_titleRegion.Right), Convert.ToInt32(m_titleRegion.Bottom), 200, 35)

          graphics.DrawString("图层:", font, sb, LayerRegionTag, GH_TextRenderingConstants.FarCenter)
          graphics.DrawString("名称:", font, sb, NameRegionTag, GH_TextRenderingConstants.FarCenter)
          graphics.DrawString("类型:", font, sb, TypeRegionTag, GH_TextRenderingConstants.FarCenter)

          graphics.DrawString(Owner.LayerFilter, font, sb, LayerRegionField, GH_TextRenderingConstants.NearCenter)
          graphics.DrawString(Owner.NameFilter, font, sb, NameRegionField, GH_TextRenderingConstants.NearCenter)
          sb.Dispose()

          ' TypeFilter is treated as a bit set; each type shows its on icon only when its bit is
          ' present.
          If ((Owner.TypeFilter And Rhino.DocObjects.ObjectType.Point) = Rhino.DocObjects.ObjectType.Point) Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Point), m_iconPointOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Point), m_iconPointOff)
          End If
          If ((Owner.TypeFilter And Rhino.DocObjects.ObjectType.Curve) = Rhino.DocObjects.ObjectType.Curve) Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Curve), m_iconCurveOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Curve), m_iconCurveOff)
          End If
          If ((Owner.TypeFilter And Rhino.DocObjects.ObjectType.Brep) = Rhino.DocObjects.ObjectType.Brep) Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Brep), m_iconBrepOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Brep), m_iconBrepOff)
          End If
          If ((Owner.TypeFilter And Rhino.DocObjects.ObjectType.Mesh) = Rhino.DocObjects.ObjectType.Mesh) Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Mesh), m_iconMeshOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Mesh), m_iconMeshOff)
          End If

        End If

        ' Disposed only after all drawing, because the style above is derived from
        ' capsule.Palette.
        capsule.Dispose()

      End If
    End Sub

    ''' <summary>
    ''' Inline editor placed over the layer field. On accept, it records undo, assigns the filter
    ''' and re-solves, but only when the text actually changed.
    ''' </summary>
    Private Class LayerInputBox
      Inherits GUI.Base.GH_TextBoxInputBase

      Private m_att As GH_GeometryPipelineAttributes

      Public Sub New(owner As GH_GeometryPipelineAttributes)
        Me.m_att = owner
        Me.Bounds = GH_Convert.ToRectangle(owner.LayerRegionField)
        Me.Font = GH_FontServer.ConsoleAdjusted
      End Sub

      Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
        If (m_att.Owner.LayerFilter <> text) Then
          m_att.Owner.RecordUndoEvent("图层过滤")
          m_att.Owner.LayerFilter = text
          m_att.Owner.ExpireSolution(True)
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Same as LayerInputBox but bound to the name field and the owner's NameFilter.
    ''' </summary>
    Private Class NameInputBox
      Inherits GUI.Base.GH_TextBoxInputBase

      Private m_att As GH_GeometryPipelineAttributes

      Public Sub New(owner As GH_GeometryPipelineAttributes)
        Me.m_att = owner
        Me.Bounds = GH_Convert.ToRectangle(owner.NameRegionField)
        Me.Font = GH_FontServer.ConsoleAdjusted
      End Sub

      Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
        If (m_att.Owner.NameFilter <> text) Then
          m_att.Owner.RecordUndoEvent("名称过滤")
          m_att.Owner.NameFilter = text
          m_att.Owner.ExpireSolution(True)
        End If
      End Sub
    End Class
  End Class

End Namespace
