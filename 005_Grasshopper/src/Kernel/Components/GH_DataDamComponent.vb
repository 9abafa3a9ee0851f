' Holds the data arriving at each input and passes it unchanged to the output at the same index:
' at once, after a quiet delay, or only when the user clicks a button drawn in the middle of the
' component. ExpireSolution decides whether an expiration is passed on. Calls with recompute False
' pass straight through in Always mode, restart a one-shot timer in Delay mode, and only mark data
' as pending in Never mode. The timer callback, the button click and menu changes all finish by
' calling ExpireSolution(True), and SolveInstance then copies the trees and clears the pending
' flag. The attributes class lays out that button, tracks hovering over it and draws either a
' clickable or an up-to-date icon from the owner's TransferPossible. The variable-parameter
' methods keep one output per input, with matching names.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.CanvasEvents
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Components
  Public Class GH_DataDamAttributes
    Inherits GH_ComponentAttributes

    ''' <summary>
    ''' Integer-snapped 26x26 square centred in the control box; recomputed on every Layout and used
    ''' for hit-testing, tooltips and drawing.
    ''' </summary>
    Private m_buttonBounds As Rectangle
    ''' <summary>
    ''' Only a change of this flag triggers a repaint, so plain movement over the button does not
    ''' keep invalidating the canvas.
    ''' </summary>
    Private m_overButton As Boolean = False
    ''' <summary>
    ''' Shared by every instance and loaded lazily by Render on first draw.
    ''' </summary>
    Private Shared m_buttonIcon As Bitmap
    Private Shared m_alwaysIcon As Bitmap

    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:Grasshopper.Kernel.Components.GH_DataDamAttributes" /> class.
    ''' </summary>
    ''' <param name="owner">The component that owns these attributes.</param>
    Public Sub New(ByVal owner As GH_DataDamComponent)
      MyBase.New(owner)
      owner.IconDisplayMode = GH_IconDisplayMode.icon
    End Sub

    ''' <summary>
    ''' Order matters: the control box must exist in m_innerBounds before inputs and outputs are
    ''' placed against its left and right edges, and the overall bounds are derived last from all
    ''' three.
    ''' </summary>
    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)
      m_innerBounds = LayoutControlBox()
      LayoutInputParams(Owner, m_innerBounds)
      LayoutOutputParams(Owner, m_innerBounds)
      Bounds = LayoutBounds(Owner, m_innerBounds)
    End Sub

    Private Function LayoutControlBox() As RectangleF
      Dim width As Integer = 32
      Dim height As Integer = 32

      Dim pivotpt As Point = GH_Convert.ToPoint(Pivot)

      ' The box grows by 20 units per parameter on the busier side, so 1 parameter keeps the 32
      ' minimum while 3 inputs give a height of 60.
      height = Math.Max(height, Math.Max(Owner.Params.Input.Count, Owner.Params.Output.Count) * 20)

      Dim controlBox As New Rectangle(pivotpt, New Size(width, height))
      Dim center_x As Single = 0.5F * (controlBox.Left + controlBox.Right)
      Dim center_y As Single = 0.5F * (controlBox.Top + controlBox.Bottom)
      ' Example: a pivot at (100, 50) with height 32 gives a centre of (116, 66) and a button at
      ' (103, 53) sized 26x26.
      m_buttonBounds = GH_Convert.ToRectangle(New RectangleF(center_x - 26.0F \ 2, center_y - 26.0F \ 2, 26, 26))

      Dim componentBounds As New RectangleF(Owner.Attributes.Pivot.X - 0.5F * width, Owner.Attributes.Pivot.Y - 0.5F * height, width, height)

      Return controlBox
    End Function

    ''' <summary>
    ''' Reacts only when no mouse button is held, and claims the event only at the moment the cursor
    ''' enters or leaves the button; everything else goes to the base behaviour.
    ''' </summary>
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.None) Then
        If (CType(m_buttonBounds, RectangleF).Contains(e.CanvasLocation)) Then
          If Not m_overButton Then
            m_overButton = True
            sender.Invalidate()
            Return GH_ObjectResponse.Handled
          End If
        ElseIf (m_overButton) Then
          m_overButton = False
          sender.Invalidate()
          Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A left click on the button is always consumed, but only forces a recompute when a transfer
      ' is pending, so clicking in Always mode or on current data does nothing.
      If (e.Button = MouseButtons.Left AndAlso CType(m_buttonBounds, RectangleF).Contains(e.CanvasLocation)) Then
        Dim damComponent As GH_DataDamComponent = CType(Me.Owner, GH_DataDamComponent)
        If damComponent.TransferPossible Then
          damComponent.ExpireSolution(True)
        End If
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      If (CType(m_buttonBounds, RectangleF).Contains(canvasPoint)) Then
        If CType(Owner, GH_DataDamComponent).TransferPossible Then
          e.Icon = My.Resources.Res_ObjectIcons.Obj_DataBufferButton_24x24
          e.Title = "Data Dam"
          e.Text = "Click here to transfer data from inputs to outputs"
        Else
          e.Icon = My.Resources.Res_ObjectIcons.Obj_DataBufferAlways_24x24
          e.Title = "Data Dam"
          e.Text = "Data is already up to date, you do not need to click here"
        End If
      Else
        MyBase.SetupTooltip(canvasPoint, e)
      End If
    End Sub

    ''' <summary>
    ''' Only the input wires are drawn from here; the Objects channel draws the capsule and then the
    ''' button icon on top of it.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          For Each param As IGH_Param In Owner.Params.Input
            param.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
          Next
          Exit Select
        Case GH_CanvasChannel.Objects
          ' The 10-unit margin lets a component that is just off-screen still be drawn.
          If canvas.Viewport.IsVisible(Bounds, 10) Then
            RenderComponentCapsule(canvas, graphics, True, False, False, True, True, True)

            'Cache the 'Always On' icons, since these will look better once they've been scaled down.
            If m_buttonIcon Is Nothing Then
              m_buttonIcon = My.Resources.Res_ObjectIcons.Obj_DataBufferButton_24x24
            End If
            If m_alwaysIcon Is Nothing Then
              m_alwaysIcon = My.Resources.Res_ObjectIcons.Obj_DataBuffer_24x24
            End If

            ' Returns zero when the canvas is zoomed far out, which skips the icon entirely;
            ' otherwise alpha / 255 gives the icon's opacity between 0 and 1.
            Dim alpha As Integer = GH_Canvas.ZoomFadeLow
            If (alpha > 0) Then
              graphics.InterpolationMode = InterpolationMode.HighQualityBicubic

              Dim mouseLocation As Point
              Dim rect As Rectangle = m_buttonBounds
              If CType(Owner, GH_DataDamComponent).TransferPossible Then
                If m_overButton Then
                  ' The cursor is re-read and converted to canvas coordinates, so the highlight
                  ' appears only while the pointer is really inside the button, even if
                  ' m_overButton has not yet been cleared.
                  mouseLocation = canvas.PointToClient(System.Windows.Forms.Cursor.Position)
                  mouseLocation = GH_Convert.ToPoint(canvas.Viewport.UnprojectPoint(mouseLocation))
                  If rect.Contains(mouseLocation) Then
                    GH_GraphicsUtil.RenderHighlightBox(graphics, rect, 0)
                  End If
                End If
                GH_GraphicsUtil.RenderCenteredIcon(graphics, rect, m_buttonIcon, alpha / 255.0)
              Else
                GH_GraphicsUtil.RenderCenteredIcon(graphics, rect, m_alwaysIcon, alpha / 255.0)
              End If
            End If
          End If
          Exit Select
      End Select
    End Sub
  End Class

  ''' <summary>
  ''' Component whose inputs and outputs come in matched pairs. It forwards each input tree to its
  ''' output only when the buffering rules allow it.
  ''' </summary>
  Public Class GH_DataDamComponent
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

#Region "Custom UI"
    ''' <summary>
    ''' Creates an instance of a <see cref="GH_DataDamAttributes" /> class linked to this component and assigns it to the <see cref="GH_DocumentObject.Attributes" /> property.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_DataDamAttributes(Me)
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_DataDamComponent"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Data Dam", "Dam", "Delay data on its way through the document", "Params", "Util")
      ' Preview is off by default.
      Me.Hidden = True
      ' Keeps output nicknames in step when the user renames an input.
      AddHandler Params.ParameterChanged, AddressOf ParamChanged
    End Sub
#End Region

#Region "Rendering"
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_DataBuffer_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{65283518-AD00-49d3-87FB-F76823EBB162}")
      End Get
    End Property
#End Region

#Region "Parameter I/O"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data A", "A", "Data to buffer", GH_ParamAccess.tree)
      ' Optional, so an empty input does not stop the component from solving; the matching output
      ' simply stays empty.
      pManager(0).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data A", "A", "Buffered data", GH_ParamAccess.tree)
    End Sub
#End Region

#Region "Properties - Non-Solution"
    ''' <summary>
    ''' New instances start in Never mode with a one-second delay. Read uses different fallbacks
    ''' when a file lacks these keys.
    ''' </summary>
    Private m_mode As BufferMode = BufferMode.Never
    Private m_delay As TimeSpan = New TimeSpan(0, 0, 1)

    ''' <summary>
    ''' The integer values are what Write stores and Read maps back, so they must not be renumbered.
    ''' </summary>
    Public Enum BufferMode
      Never = 0
      Always = 1
      Delay = 2
    End Enum
#End Region

#Region "UI Methods"
    ''' <summary>
    ''' The delay captions are parsed again by Menu_DelayClicked, so changing one means changing its
    ''' Like pattern too. The tick checks below mark the current preset; a delay that matches none
    ''' of them leaves every delay item unchecked.
    ''' </summary>
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
      Dim tsiDelayAlways As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Always", AddressOf Menu_AlwaysClicked)
      Dim tsiDelay025 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "0.25 seconds", AddressOf Menu_DelayClicked)
      Dim tsiDelay050 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "0.5 seconds", AddressOf Menu_DelayClicked)
      Dim tsiDelay100 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "1.0 seconds", AddressOf Menu_DelayClicked)
      Dim tsiDelay200 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "2.0 seconds", AddressOf Menu_DelayClicked)
      Dim tsiDelay1000 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "10.0 seconds", AddressOf Menu_DelayClicked)
      Dim tsiDelayNever As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Never", AddressOf Menu_NeverClicked)
      tsiDelayAlways.ToolTipText = "Supply data immediately to the output parameters"
      tsiDelay025.ToolTipText = "Buffer data for a quarter of a second"
      tsiDelay050.ToolTipText = "Buffer data for half a second"
      tsiDelay100.ToolTipText = "Buffer data for one second"
      tsiDelay200.ToolTipText = "Buffer data for two seconds"
      tsiDelay1000.ToolTipText = "Buffer data for ten seconds"
      tsiDelayNever.ToolTipText = "Never automatically supply data to the output parameters"

      Select Case Mode
        Case BufferMode.Always : tsiDelayAlways.Checked = True
        Case BufferMode.Delay
          ' A TimeSpan has 10,000,000 ticks per second, so 2,500,000 ticks is 0.25 seconds and
          ' 100,000,000 is 10 seconds.
          If m_delay.Ticks = 2500000 Then tsiDelay025.Checked = True
          If m_delay.Ticks = 5000000 Then tsiDelay050.Checked = True
          If m_delay.Ticks = 10000000 Then tsiDelay100.Checked = True
          If m_delay.Ticks = 20000000 Then tsiDelay200.Checked = True
          If m_delay.Ticks = 100000000 Then tsiDelay1000.Checked = True
        Case BufferMode.Never : tsiDelayNever.Checked = True
      End Select
      Return False
    End Function
    Private Sub Menu_AlwaysClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Mode <> BufferMode.Always) Then
        RecordUndoEvent("Buffer Mode Change")
        Mode = BufferMode.Always
        ' Recomputes at once so any data held while buffering reaches the outputs straight away.
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_DelayClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim tsi As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If tsi IsNot Nothing Then
        Dim newDelay As TimeSpan = TimeSpan.Zero
        ' Like patterns are anchored, so "1.0 *" does not match "10.0 seconds" and "0.5 *" does
        ' not match "0.25 seconds". A caption matching no pattern leaves the delay at zero and the
        ' click is ignored.
        If tsi.Text Like "0.25 *" Then newDelay = New TimeSpan(2500000)
        If tsi.Text Like "0.5 *" Then newDelay = New TimeSpan(5000000)
        If tsi.Text Like "1.0 *" Then newDelay = New TimeSpan(10000000)
        If tsi.Text Like "2.0 *" Then newDelay = New TimeSpan(20000000)
        If tsi.Text Like "10.0 *" Then newDelay = New TimeSpan(100000000)
        If (newDelay.Ticks <> 0) Then
          ' An undo record and a recompute happen only when the mode or the delay actually
          ' changes.
          If (Mode <> BufferMode.Delay OrElse Delay.Ticks <> newDelay.Ticks) Then
            RecordUndoEvent("Buffer Mode Change")
            Mode = BufferMode.Delay
            Delay = newDelay
            ExpireSolution(True)
          End If
        End If
      End If
    End Sub
    Private Sub Menu_NeverClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (Mode <> BufferMode.Never) Then
        RecordUndoEvent("Buffer Mode Change")
        Mode = BufferMode.Never
        ' No recompute here: pending data stays held until the button is clicked.
        DestroyTimer()
      End If
    End Sub
#End Region

#Region "Properties"
    Public Property Mode() As BufferMode
      Get
        Return m_mode
      End Get
      Set(ByVal value As BufferMode)
        m_mode = value
      End Set
    End Property
    Public Property Delay() As TimeSpan
      Get
        Return m_delay
      End Get
      Set(ByVal value As TimeSpan)
        m_delay = value
      End Set
    End Property

    ''' <summary>
    ''' Drives both the button icon and the click behaviour; in Always mode nothing is ever pending,
    ''' whatever the stored flag says.
    ''' </summary>
    Public ReadOnly Property TransferPossible() As Boolean
      Get
        If (m_mode = BufferMode.Always) Then Return False
        Return m_transferPossible
      End Get
    End Property
#End Region

#Region "Solution"
    ''' <summary>
    ''' Set by every expiration and cleared by SolveInstance, so true means inputs changed since the
    ''' outputs were last written.
    ''' </summary>
    Private m_transferPossible As Boolean = False
    Private m_timer As Threading.Timer

    ''' <summary>
    ''' Recompute True comes from the button, the timer or a menu change: the timer is stopped and
    ''' the expiration continues normally. With recompute False, Never mode lets nothing through,
    ''' Delay mode restarts the countdown, and Always mode passes the call on. Example: with a 1 s
    ''' delay, expirations at 0 s and 0.6 s lead to a single recompute at about 1.6 s.
    ''' </summary>
    Public Overrides Sub ExpireSolution(ByVal recompute As Boolean)
      m_transferPossible = True
      If (recompute) Then
        DisableTimer()
        MyBase.ExpireSolution(recompute)
      Else
        Select Case Mode
          Case BufferMode.Never : DestroyTimer()
          Case BufferMode.Delay : EnsureTimer()
          Case BufferMode.Always : MyBase.ExpireSolution(recompute)
        End Select
      End If
    End Sub

    ''' <summary>
    ''' The timer is torn down so its callback cannot expire a component that has left its document.
    ''' </summary>
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      DestroyTimer()
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      Select Case context
        Case GH_DocumentContext.Close, GH_DocumentContext.SwitchToSingleDocumentMode, GH_DocumentContext.UnloadServer
          DestroyTimer()
      End Select
      MyBase.DocumentContextChanged(document, context)
    End Sub

    ''' <summary>
    ''' The timer is stopped first so a countdown started before this solve cannot trigger a second
    ''' one. The loop relies on the outputs matching the inputs one to one, which the
    ''' variable-parameter code maintains; an input with no data leaves its output empty.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DisableTimer()
      DA.DisableGapLogic()
      m_transferPossible = False

      For i As Integer = 0 To Params.Input.Count - 1
        Dim tree As GH_Structure(Of IGH_Goo) = Nothing
        If (DA.GetDataTree(Of IGH_Goo)(i, tree)) Then
          DA.SetDataTree(i, tree)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Stopping the timer throws ObjectDisposedException if
    ''' DestroyTimer disposed it in the meantime, and the callback then quits; otherwise the
    ''' expiration is marshalled onto the UI thread.
    ''' </summary>
    Private Sub TimerCallback(ByVal state As Object)
      ' The one-argument Timer constructor in EnsureTimer passes the timer itself as state.
      Dim timer As Threading.Timer = TryCast(state, Threading.Timer)
      Try
        timer.Change(-1, -1)
      Catch ex As System.ObjectDisposedException
        Return
      End Try
      If (Instances.DocumentEditor Is Nothing) Then Return
      If (Instances.DocumentEditor.IsDisposed) Then Return
      Eto.Forms.Application.Instance.Invoke(New Action(AddressOf TimerCallbackThreadSafe))
    End Sub
    Private Sub TimerCallbackThreadSafe()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' A period of -1 makes the timer one-shot, and stopping it before re-arming turns each call
    ''' into a restart of the full delay; 0.25 s becomes a due time of 250 ms.
    ''' </summary>
    Private Sub EnsureTimer()
      If (m_timer Is Nothing) Then m_timer = New Threading.Timer(AddressOf TimerCallback)
      m_timer.Change(-1, -1)
      m_timer.Change(Convert.ToInt32(Me.Delay.TotalMilliseconds), -1)
    End Sub
    Private Sub DisableTimer()
      If (m_timer IsNot Nothing) Then
        m_timer.Change(-1, -1)
      End If
    End Sub
    ''' <summary>
    ''' Stops the timer before disposing it and clears the field, so EnsureTimer will build a new
    ''' one next time.
    ''' </summary>
    Private Sub DestroyTimer()
      DisableTimer()
      If (m_timer IsNot Nothing) Then
        m_timer.Dispose()
        m_timer = Nothing
      End If
    End Sub
#End Region

#Region "IO"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetInt64("BufferDelay", Delay.Ticks)
      writer.SetInt32("BufferMode", CInt(Mode))
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' A missing delay key falls back to one second and a missing mode key to Delay; any stored
    ''' mode other than 0 or 1 is also read as Delay.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim delayTicks As Int64 = TimeSpan.TicksPerSecond
      reader.TryGetInt64("BufferDelay", delayTicks)
      Me.Delay = New TimeSpan(delayTicks)

      Dim modeValue As Int32 = BufferMode.Delay
      reader.TryGetInt32("BufferMode", modeValue)
      Select Case modeValue
        Case 0 : Me.Mode = BufferMode.Never
        Case 1 : Me.Mode = BufferMode.Always
        Case Else : Me.Mode = BufferMode.Delay
      End Select

      Return MyBase.Read(reader)
    End Function
#End Region

    ''' <summary>
    ''' Only input-side nickname events matter, since outputs copy their names from the inputs.
    ''' </summary>
    Private Sub ParamChanged(ByVal sender As Object, ByVal e As GH_ParamServerEventArgs)
      If e.ParameterSide = GH_ParameterSide.Output Then Return
      If e.OriginalArguments.Type = GH_ObjectEventType.NickName OrElse e.OriginalArguments.Type = GH_ObjectEventType.NickNameAccepted Then
        MatchNickNames()
      End If
    End Sub

#Region "Variable Parameters"
    ''' <summary>
    ''' Inputs may be inserted anywhere, but outputs only ever appear as the partner of a new input.
    ''' </summary>
    Public Function CanInsertParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
      If (side = GH_ParameterSide.Output) Then Return False
      Return True
    End Function
    Public Function CanRemoveParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
      If (side = GH_ParameterSide.Output) Then Return False
      ' At least one input pair always remains.
      If (Params.Input.Count <= 1) Then Return False
      Return True
    End Function
    ''' <summary>
    ''' The paired output is registered at the same index before the input is returned. The empty
    ''' nickname is later replaced by VariableParameterMaintenance with an unused letter.
    ''' </summary>
    Public Function CreateParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
      Dim output As New Param_GenericObject
      Params.RegisterOutputParam(output, index)

      Dim input As IGH_Param = New Param_GenericObject
      input.NickName = String.Empty
      Return input
    End Function
    Public Function DestroyParameter(ByVal side As GH_ParameterSide, ByVal index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
      ' Removes the output at the same index as the input being destroyed, keeping the pairs
      ' aligned.
      Params.UnregisterOutputParameter(Params.Output(index))
      Return True
    End Function
    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
      For i As Integer = 0 To Params.Input.Count - 1
        Dim param As IGH_Param = Params.Input(i)
        ' Only blank nicknames are filled, with a letter not yet used by another input;
        ' user-chosen nicknames are kept.
        If (param.NickName = String.Empty) Then param.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Params.Input)
        param.Name = String.Format("Data {0}", param.NickName)
        param.Description = "Data to buffer"
        param.Access = GH_ParamAccess.tree
        param.Optional = True
      Next

      ' RepairParameterMatching calls this method again once the counts match, so that second pass
      ' skips the repair and goes straight to copying names.
      If (Params.Output.Count <> Params.Input.Count) Then
        RepairParameterMatching()
      End If

      For i As Integer = 0 To Params.Input.Count - 1
        Params.Output(i).Name = Params.Input(i).Name
        Params.Output(i).NickName = Params.Input(i).NickName
        Params.Output(i).Description = "Buffered data"
        ' Output nicknames cannot be edited directly, so the input nickname is their only source.
        Params.Output(i).MutableNickName = False
      Next
    End Sub

    Private Sub RepairParameterMatching()
      If (Params.Output.Count <> Params.Input.Count) Then
        ' Adds or removes outputs only at the end of the list until both sides have the same
        ' count.
        Do Until Params.Output.Count = Params.Input.Count
          If Params.Output.Count < Params.Input.Count Then
            Params.RegisterOutputParam(New Param_GenericObject)
          Else
            Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
          End If
        Loop
        VariableParameterMaintenance()
      End If
    End Sub

    Private Sub MatchNickNames()
      For i As Integer = 0 To Params.Input.Count - 1
        ' Guards against the moment when outputs are fewer than inputs, before the counts have
        ' been repaired.
        If (i >= Params.Output.Count) Then Exit For
        Params.Output(i).NickName = Params.Input(i).NickName
        Params.Output(i).Name = String.Format("Data {0}", Params.Output(i).NickName)
      Next
    End Sub
#End Region

  End Class
End Namespace
