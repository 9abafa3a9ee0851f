' Holds data back between a component's inputs and outputs, and releases it on a click, after a
' timed delay, or at once. The data component reacts to expiry: a non-recomputing expire only
' marks a transfer as pending and, in delay mode, starts a one-shot thread-pool timer. A click, a
' timer tick or a mode change calls ExpireSolution(True), and the following solve copies every
' input tree to the output at the same index. The attributes class lays out and draws the central
' button and turns clicks into that recomputing expire. Output parameters are kept paired
' one-to-one with inputs by position, with names mirrored from the inputs.
Imports System.Windows.Forms
Imports System.Threading
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Components

    ''' <summary>
    ''' Implements UI attributes that can respond to clicking events.
    ''' </summary>
    Public Class GH_DataDamAttributes : Inherits Kernel.Attributes.GH_ComponentAttributes
        ''' <summary>
        ''' Control area between the input and output parameter columns; Layout computes it first
        ''' because the parameter and overall bounds are derived from it.
        ''' </summary>
        Private m_innerBounds As RectangleF
        ''' <summary>
        ''' Integer hit rectangle of the button, shared by hover tracking, click handling, tooltips
        ''' and rendering.
        ''' </summary>
        Private m_buttonBounds As Rectangle
        Private m_buttonIcon As Bitmap
        Private m_alwaysIcon As Bitmap
        ''' <summary>
        ''' Hover flag, so the canvas is only invalidated when the cursor enters or leaves the
        ''' button.
        ''' </summary>
        Private m_overButton As Boolean

        Public Sub New(owner As GH_DataDamComponent)
            MyBase.New(owner)
            m_overButton = False
            owner.IconDisplayMode = GH_IconDisplayMode.icon
        End Sub
        Protected Overrides Sub Layout()
            ' Snapping the pivot to whole units keeps the integer button rectangle aligned with
            ' the drawn capsule.
            Pivot = GH_Convert.ToPoint(Pivot)
            m_innerBounds = LayoutControlBox()
            Kernel.Attributes.GH_ComponentAttributes.LayoutInputParams(Owner, m_innerBounds)
            Kernel.Attributes.GH_ComponentAttributes.LayoutOutputParams(Owner, m_innerBounds)
            Bounds = Kernel.Attributes.GH_ComponentAttributes.LayoutBounds(Owner, m_innerBounds)
        End Sub
        ''' <summary>
        ''' The box is 32 wide and 20 units tall per parameter row, but never shorter than 32; for
        ''' example, 3 inputs give max(32, 3*20) = 60. The box starts at the pivot, and the 26x26
        ''' button is centred inside it as a side effect.
        ''' </summary>
        Private Function LayoutControlBox() As RectangleF
            Dim s_ctlWidth As Integer = 32
            Dim s_ctlHeight As Integer = 32
            Dim location As Point = GH_Convert.ToPoint(Pivot)

            s_ctlHeight = Math.Max(s_ctlHeight, Math.Max(Owner.Params.Input.Count, Owner.Params.Output.Count) * 20)

            Dim inner_bounds As New Rectangle(location, New Size(s_ctlWidth, s_ctlHeight))

            Dim cx As Single = 0.5F * (inner_bounds.Left + inner_bounds.Right)
            Dim cy As Single = 0.5F * (inner_bounds.Top + inner_bounds.Bottom)

            m_buttonBounds = GH_Convert.ToRectangle(New RectangleF(cx - 13.0F, cy - 13.0F, 26.0F, 26.0F))

            Dim boxBounds As New RectangleF(Owner.Attributes.Pivot.X - 0.5F * s_ctlWidth, Owner.Attributes.Pivot.Y - 0.5F * s_ctlHeight, s_ctlWidth, s_ctlHeight)
            Return inner_bounds
        End Function
        Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Hover is tracked only while no mouse button is held, so drags pass through to the
            ' base class.
            If e.Button = MouseButtons.None Then
                If m_buttonBounds.Contains(e.CanvasLocation) Then
                    ' Returns Handled only when the hover state actually changes; otherwise the
                    ' move falls through to the base handling.
                    If Not m_overButton Then
                        m_overButton = True
                        sender.Invalidate()
                        Return GH_ObjectResponse.Handled
                    End If
                Else
                    If m_overButton Then
                        m_overButton = False
                        sender.Invalidate()
                        Return GH_ObjectResponse.Handled
                    End If
                End If
            End If

            Return MyBase.RespondToMouseMove(sender, e)
        End Function
        Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If e.Button = MouseButtons.Left Then
                ' A left release on the button is consumed even when nothing is pending, but only
                ' forces a recomputing expire, and therefore a transfer, when TransferPossible is
                ' true.
                If m_buttonBounds.Contains(e.CanvasLocation) Then
                    Dim damOwner As GH_DataDamComponent = TryCast(Me.Owner, GH_DataDamComponent)
                    If damOwner.TransferPossible Then damOwner.ExpireSolution(True)
                    Return GH_ObjectResponse.Handled
                End If
            End If

            Return MyBase.RespondToMouseUp(sender, e)
        End Function
        ''' <summary>
        ''' Over the button, the tooltip says whether a click would move data; anywhere else the
        ''' component's normal tooltip is shown.
        ''' </summary>
        Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs)
            If m_buttonBounds.Contains(GH_Convert.ToPoint(canvasPoint)) Then
                Dim damOwner As GH_DataDamComponent = TryCast(Me.Owner, GH_DataDamComponent)
                If damOwner.TransferPossible Then
                    e.Icon = My.Resources.Res_ObjectIcons.Obj_DataBufferButton_24x24
                    e.Title = "数据坝"
                    e.Text = "单击此处将数据从输入传输到输出"
                Else
                    e.Icon = My.Resources.Res_ObjectIcons.Obj_DataBufferAlways_24x24
                    e.Title = "数据坝"
                    e.Text = "数据已经是最新的，您不需要单击此处"
                End If
            Else
                MyBase.SetupTooltip(canvasPoint, e)
            End If
        End Sub
        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Wires
                    ' Only the input parameters draw wires, because each parameter draws the wires
                    ' that arrive at it.
                    For Each p As IGH_Param In Owner.Params.Input
                        p.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
                    Next

                Case GH_CanvasChannel.Objects
                    ' Skips drawing when the bounds, grown by a 10 unit margin, are off screen.
                    If (canvas.Viewport.IsVisible(Bounds, 10)) Then
#Region "Capsule"

                        RenderComponentCapsule(canvas, graphics, True, False, False, True, True, True)
#End Region


#Region "Icons"

                        ' Icons are loaded lazily on the first visible render and then reused.
                        If (m_buttonIcon Is Nothing) Then m_buttonIcon = My.Resources.Res_ObjectIcons.Obj_DataBufferButton_24x24
                        If (m_alwaysIcon Is Nothing) Then m_alwaysIcon = My.Resources.Res_ObjectIcons.Obj_DataBuffer_24x24

                        ' The fade value drops to zero when zoomed far out, and in that case no
                        ' icon is drawn; otherwise it is scaled to a 0-1 opacity below.
                        Dim buttonAlpha As Integer = Grasshopper.GUI.Canvas.GH_Canvas.ZoomFadeLow

                        If (buttonAlpha > 0) Then
                            graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            Dim icnbounds As Rectangle = m_buttonBounds

                            Dim damOwner As GH_DataDamComponent = TryCast(Me.Owner, GH_DataDamComponent)
                            If damOwner.TransferPossible Then
                                ' The hover flag can be stale when the canvas is panned or zoomed
                                ' without a mouse move, so the current cursor position is
                                ' projected into canvas space and tested again before the
                                ' highlight is drawn.
                                If (m_overButton) Then
                                    Dim mouse_location As Point = canvas.PointToClient(Cursor.Position)
                                    mouse_location = GH_Convert.ToPoint(canvas.Viewport.UnprojectPoint(mouse_location))
                                    If (icnbounds.Contains(mouse_location)) Then
                                        GH_GraphicsUtil.RenderHighlightBox(graphics, icnbounds, 0)
                                    End If
                                End If

                                GH_GraphicsUtil.RenderCenteredIcon(graphics, icnbounds, m_buttonIcon, buttonAlpha / 255.0)
                            Else
                                ' With nothing pending, or in Always mode, the plain icon shows
                                ' that the outputs are current.
                                GH_GraphicsUtil.RenderCenteredIcon(graphics, icnbounds, m_alwaysIcon, buttonAlpha / 255.0)
                            End If
                        End If
#End Region

                    End If
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Represents a component object that can control dataflow rates.
    ''' </summary>
    Partial Public Class GH_DataDamComponent
        Inherits GH_Component
        Implements IGH_VariableParameterComponent
        ''' <summary>
        ''' The component is hidden so that its buffered output is not previewed. It listens for
        ''' parameter changes to keep output nicknames in step with the inputs.
        ''' </summary>
        Public Sub New()
            MyBase.New("数据坝", "数据坝", "延迟数据从其左侧向右侧流动，直到被单击为止", "参数", "公用")
            Me.Hidden = True
            AddHandler Params.ParameterChanged, AddressOf ParamChanged
        End Sub
        Public Overrides Sub CreateAttributes()
            Me.m_attributes = New GH_DataDamAttributes(Me)
        End Sub
        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_DataBuffer_24x24
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{65283518-AD00-49d3-87FB-F76823EBB162}")
            End Get
        End Property

        ''' <summary>
        ''' Starts with one optional tree input; further inputs are added through the
        ''' variable-parameter methods below.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
            pManager.AddGenericParameter("数据A", "A", "要缓冲的数据", GH_ParamAccess.tree)
            pManager.Item(0).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
            pManager.AddGenericParameter("数据A", "A", "缓冲后的数据", GH_ParamAccess.tree)
        End Sub
        ''' <summary>
        ''' Marks the current mode. In delay mode an item is checked only when the delay matches one
        ''' of the five presets exactly in ticks (10,000,000 ticks per second, so 2,500,000 is 0.25
        ''' s); a delay read from a file that matches no preset leaves every item unchecked.
        ''' </summary>
        Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
            Dim item_imm As ToolStripMenuItem = Menu_AppendItem(menu, "总是", AddressOf Menu_AlwaysClicked)
            Dim item_25 As ToolStripMenuItem = Menu_AppendItem(menu, "0.25 秒", AddressOf Menu_DelayClicked)
            Dim item_50 As ToolStripMenuItem = Menu_AppendItem(menu, "0.5 秒", AddressOf Menu_DelayClicked)
            Dim item_1 As ToolStripMenuItem = Menu_AppendItem(menu, "1.0 秒", AddressOf Menu_DelayClicked)
            Dim item_2 As ToolStripMenuItem = Menu_AppendItem(menu, "2.0 秒", AddressOf Menu_DelayClicked)
            Dim item_10 As ToolStripMenuItem = Menu_AppendItem(menu, "10.0 秒", AddressOf Menu_DelayClicked)
            Dim item_nvr As ToolStripMenuItem = Menu_AppendItem(menu, "从不", AddressOf Menu_NeverClicked)

            item_imm.ToolTipText = "立即将数据提供给输出参数"
            item_25.ToolTipText = "缓冲数据四分之一秒"
            item_50.ToolTipText = "缓冲数据半秒钟"
            item_1.ToolTipText = "缓冲数据一秒钟"
            item_2.ToolTipText = "缓冲数据两秒钟"
            item_10.ToolTipText = "缓冲数据十秒钟"
            item_nvr.ToolTipText = "不自动向输出参数提供数据"

            Select Case (Mode)
                Case BufferMode.Always
                    item_imm.Checked = True
                Case BufferMode.Never
                    item_nvr.Checked = True
                Case BufferMode.Delay
                    If (m_delay.Ticks = 2500000) Then
                        item_25.Checked = True
                    ElseIf (m_delay.Ticks = 5000000) Then
                        item_50.Checked = True
                    ElseIf (m_delay.Ticks = 10000000) Then
                        item_1.Checked = True
                    ElseIf (m_delay.Ticks = 20000000) Then
                        item_2.Checked = True
                    ElseIf (m_delay.Ticks = 100000000) Then
                        item_10.Checked = True
                    End If
            End Select

            Return False
        End Function

        Private Sub Menu_AlwaysClicked(sender As Object, e As EventArgs)
            ' The undo record and the recomputing expire happen only on a real change; the expire
            ' lets any held data flow through at once.
            If (Mode <> BufferMode.Always) Then
                RecordUndoEvent("Buffer Mode Change")
                Mode = BufferMode.Always
                ExpireSolution(True)
            End If
        End Sub
        Private Sub Menu_DelayClicked(sender As Object, e As EventArgs)
            Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If item IsNot Nothing Then
                Dim ts As TimeSpan = TimeSpan.Zero
                ' The delay is recovered from the menu text prefix; text that matches no pattern
                ' leaves ts at zero, and nothing changes.
                If (item.Text Like "0.25 *") Then
                    ts = New TimeSpan(2500000)
                ElseIf (item.Text Like "0.5 *") Then
                    ts = New TimeSpan(5000000)
                ElseIf (item.Text Like "1.0 *") Then
                    ts = New TimeSpan(10000000)
                ElseIf (item.Text Like "2.0 *") Then
                    ts = New TimeSpan(20000000)
                ElseIf (item.Text Like "10.0 *") Then
                    ts = New TimeSpan(100000000)
                End If

                If (ts.Ticks <> 0) Then
                    ' The undo event is recorded only when the mode or the delay actually differs
                    ' from the current setting.
                    If (Mode <> BufferMode.Delay OrElse Delay.Ticks <> ts.Ticks) Then
                        RecordUndoEvent("Buffer Mode Change")
                        Mode = BufferMode.Delay
                        Delay = ts
                        ExpireSolution(True)
                    End If
                End If

            End If
        End Sub
        ''' <summary>
        ''' Switching to Never records undo but does not expire, so already released data stays on
        ''' the outputs, and pending data waits for a click.
        ''' </summary>
        Private Sub Menu_NeverClicked(sender As Object, e As EventArgs)
            If (Mode <> BufferMode.Never) Then
                RecordUndoEvent("Buffer Mode Change")
                Mode = BufferMode.Never
            End If
        End Sub


        ''' <summary>
        ''' The delay defaults to one second (10,000,000 ticks), which is the same default Read uses
        ''' when the file has no stored delay.
        ''' </summary>
        Private m_delay As New TimeSpan(0, 0, 1)
        Public Property Mode As BufferMode
            Get
                Return m_mode
            End Get
            Set(value As BufferMode)
                m_mode = value
            End Set
        End Property
        Public Property Delay As TimeSpan
            Get
                Return m_delay
            End Get
            Set(value As TimeSpan)
                m_delay = value
            End Set
        End Property
        ''' <summary>
        ''' Always reports False in Always mode, since data flows through without a click. Otherwise
        ''' it is set by any expire and cleared by the next solve.
        ''' </summary>
        Public ReadOnly Property TransferPossible As Boolean
            Get
                If (m_mode = BufferMode.Always) Then Return False
                Return m_transferPossible
            End Get
        End Property
        ''' <summary>
        ''' Every expire marks a transfer as pending. A recomputing expire cancels any countdown and
        ''' lets the solve copy the data. A non-recomputing expire is held back by mode: Never drops
        ''' the timer so only a click releases data; Delay restarts the countdown; Always passes the
        ''' expire on as usual.
        ''' </summary>
        Public Overrides Sub ExpireSolution(recompute As Boolean)
            m_transferPossible = True

            If (recompute) Then
                DisableTimer()
                MyBase.ExpireSolution(recompute)
            Else
                Select Case Mode
                    Case BufferMode.Never
                        DestroyTimer()
                    Case BufferMode.Delay
                        EnsureTimer()
                    Case BufferMode.Always
                        MyBase.ExpireSolution(recompute)
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Disposes the timer so that a pending tick cannot expire a component that has been
        ''' removed.
        ''' </summary>
        Public Overrides Sub RemovedFromDocument(document As GH_Document)
            DestroyTimer()
            MyBase.RemovedFromDocument(document)
        End Sub
        Public Overrides Sub DocumentContextChanged(document As GH_Document, context As GH_DocumentContext)
            ' Closing, locking or unlocking the document discards any running countdown.
            If (context = GH_DocumentContext.Close) OrElse (context = GH_DocumentContext.Lock) OrElse (context = GH_DocumentContext.Unlock) Then
                DestroyTimer()
            End If
            MyBase.DocumentContextChanged(document, context)
        End Sub
        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            ' A solve releases the held data, so any countdown is cancelled and the pending flag
            ' is cleared.
            DisableTimer()
            ' Gap logic is disabled so that an empty or missing input does not block the copying
            ' of the other inputs.
            DA.DisableGapLogic()
            m_transferPossible = False

            ' Input i is copied to output i, which relies on VariableParameterMaintenance keeping
            ' the two lists the same length; an input that yields no tree is skipped.
            For i As Integer = 0 To Me.Params.Input.Count - 1
                Dim data As GH_Structure(Of IGH_Goo) = Nothing
                If Not DA.GetDataTree(i, data) Then Continue For

                DA.SetDataTree(i, data)
            Next
        End Sub
        ''' <summary>
        ''' Runs on a thread-pool thread. The timer is stopped first, then the expire is marshalled
        ''' onto the editor's UI thread with Invoke; it is dropped when no editor exists or the
        ''' editor is disposed.
        ''' </summary>
        Private Sub TimerCallback(state As Object)
            DisableTimer()
            If (Instances.DocumentEditor IsNot Nothing) Then
                If Not Instances.DocumentEditor.IsDisposed Then
                    Instances.DocumentEditor.Invoke(Sub() TimerCallbackThreadSafe())
                End If
            End If
        End Sub
        Private Sub TimerCallbackThreadSafe()
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Change(-1, -1) cancels any pending tick, so a burst of upstream expiries keeps pushing
        ''' the release back. The second call arms a single tick after Delay milliseconds (for
        ''' example, 0.5 s gives 500) with no repeat.
        ''' </summary>
        Private Sub EnsureTimer()
            If m_timer Is Nothing Then m_timer = New Threading.Timer(AddressOf TimerCallback)
            m_timer.Change(-1, -1)
            m_timer.Change(Convert.ToInt32(Me.Delay.TotalMilliseconds), -1)
        End Sub
        Private Sub DisableTimer()
            ' Stops the countdown but keeps the timer object so it can be rearmed cheaply.
            If (m_timer IsNot Nothing) Then m_timer.Change(-1, -1)
        End Sub
        Private Sub DestroyTimer()
            DisableTimer()

            If (m_timer IsNot Nothing) Then
                m_timer.Dispose()
                m_timer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The delay is stored as raw ticks and the mode as its integer value.
        ''' </summary>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            writer.SetInt64("BufferDelay", Delay.Ticks)
            writer.SetInt32("BufferMode", CInt(Mode))
            Return MyBase.Write(writer)
        End Function
        ''' <summary>
        ''' A missing key falls back to 1 s and mode value 2. Read maps 0 to Never, 1 to Always and
        ''' any other value to Delay, so the round trip with Write depends on BufferMode having
        ''' those numeric values.
        ''' </summary>
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            Dim ticks As Int64 = 10000000
            Call reader.TryGetInt64("BufferDelay", ticks)
            Me.Delay = New TimeSpan(ticks)

            Dim imode As Integer = 2
            Call reader.TryGetInt32("BufferMode", imode)
            Select Case imode
                Case 0 : Me.Mode = BufferMode.Never
                Case 1 : Me.Mode = BufferMode.Always
                Case Else : Me.Mode = BufferMode.Delay
            End Select

            Return MyBase.Read(reader)
        End Function

        Private Sub ParamChanged(sender As Object, e As GH_ParamServerEventArgs)

            ' Only input-side events matter, because output nicknames are derived from the inputs.
            If e.ParameterSide = GH_ParameterSide.Output Then Return

            If e.OriginalArguments.Type = GH_ObjectEventType.NickName OrElse e.OriginalArguments.Type = GH_ObjectEventType.NickNameAccepted Then
                MatchNickNames()
            End If
        End Sub

        ''' <summary>
        ''' Only inputs can be added; each new input gets a matching output in CreateParameter.
        ''' </summary>
        Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
            Return side <> GH_ParameterSide.Output
        End Function

        Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
            If side = GH_ParameterSide.Output Then Return False
            ' At least one input must remain.
            If Params.Input.Count <= 1 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Registers a generic output at the same index as the new input so the pairs stay aligned.
        ''' The input is returned with an empty nickname so that maintenance assigns it a free
        ''' letter.
        ''' </summary>
        Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
            Dim output As New Parameters.Param_GenericObject
            Params.RegisterOutputParam(output, index)

            Dim p As IGH_Param = New Parameters.Param_GenericObject With {.NickName = String.Empty}
            Return p
        End Function

        ''' <summary>
        ''' Removes the output at the index of the input being removed, which keeps both lists
        ''' aligned.
        ''' </summary>
        Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
            Params.UnregisterOutputParameter(Params.Output(index))
            Return True
        End Function

        Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
            For i As Integer = 0 To Params.Input.Count - 1
                Dim p As IGH_Param = Params.Input(i)
                ' An empty nickname is replaced by a letter from A to Z that no other input
                ' already uses.
                If p.NickName = String.Empty Then p.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Params.Input)

                p.Name = String.Format("数据{0}", p.NickName)
                p.Description = "数据到缓冲区"
                p.Access = GH_ParamAccess.tree
                p.Optional = True
            Next


            ' Output count is repaired before mirroring, because the loop below indexes Output(i)
            ' for every input.
            If Params.Output.Count <> Params.Input.Count Then RepairParameterMatching()
            For i As Integer = 0 To Params.Input.Count - 1
                Params.Output(i).Name = Params.Input(i).Name
                Params.Output(i).NickName = Params.Input(i).NickName
                Params.Output(i).Description = "缓冲数据"
                ' Output nicknames are locked because they are always copied from the paired
                ' input.
                Params.Output(i).MutableNickName = False

            Next

        End Sub

        Private Sub RepairParameterMatching()
            If Params.Output.Count <> Params.Input.Count Then
                ' Adds or removes outputs only at the end, one at a time, until the counts match.
                While Params.Output.Count <> Params.Input.Count
                    If Params.Output.Count < Params.Input.Count Then
                        'Add a new output parameter
                        Params.RegisterOutputParam(New Parameters.Param_GenericObject)
                    Else
                        'Remove last output parameter
                        Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
                    End If
                End While

                ' Maintenance is re-run to rename the new outputs; the counts are now equal, so
                ' the repair is not entered again.
                VariableParameterMaintenance()
            End If

        End Sub

        ''' <summary>
        ''' Match the nicknames from the input parameters to the outputs.
        ''' </summary>
        Private Sub MatchNickNames()

            ' Stops at the shorter of the two lists, because this can run while the counts are
            ' briefly unequal.
            For i As Integer = 0 To Params.Input.Count - 1
                If i >= Params.Output.Count Then Exit For
                Params.Output(i).NickName = Params.Input(i).NickName
                Params.Output(i).Name = String.Format("Data {0}", Params.Output(i).NickName)
            Next

        End Sub
    End Class
End Namespace
