' Accumulates incoming data across solutions into a persistent tree and outputs that history
' instead of the latest input. Each time data is collected, OnVolatileDataCollected merges the new
' data into m_record when recording is on. It then trims each branch when the data limit is
' positive and replaces the outgoing data with a shallow duplicate of the record. The attributes
' class draws a record button, the nickname and an erase button in one row. The record button and
' the menu both toggle RecordData through an undo action that swaps a stored flag, while erase
' clears the record and makes the next collection discard its input.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.CompilerServices
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special

    ''' <summary>
    ''' Undo action for the RecordData flag; neither display nor solution is expired when it runs,
    ''' so the toggle does not trigger recomputation.
    ''' </summary>
    Friend Class GH_DataRecorderRecordSettingUndoAction
        Inherits GH_ObjectUndoAction

        ''' <summary>
        ''' Holds whichever flag value is not currently on the recorder; it flips on every undo or
        ''' redo.
        ''' </summary>
        Private m_record As Boolean

        Public Sub New(owner As GH_DataRecorder)
            MyBase.New(owner.InstanceGuid)
            ' Callers create the action before changing RecordData, so this captures the state
            ' that undo restores.
            Me.m_record = owner.RecordData
        End Sub
        Public Overrides ReadOnly Property ExpiresDisplay As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property ExpiresSolution As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Swaps the stored flag with the recorder's current one. For example, stored True and
        ''' current False becomes current True and stored False.
        ''' </summary>
        Protected Overrides Sub Object_Undo(doc As GH_Document, obj As IGH_DocumentObject)
            Dim tgt = TryCast(obj, GH_DataRecorder)
            If tgt IsNot Nothing Then
                Dim backup = tgt.RecordData
                tgt.RecordData = Me.m_record
                Me.m_record = backup
            End If
        End Sub
        Protected Overrides Sub Object_Redo(doc As GH_Document, obj As IGH_DocumentObject)
            ' Redo is the same swap: after an undo the field holds the newer state, so swapping
            ' again restores it.
            Me.Object_Undo(doc, obj)
        End Sub

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The stored flag is serialized alongside the base action data under the same key name
            ' the recorder itself uses.
            writer.SetBoolean("RecordData", Me.m_record)
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            reader.TryGetBoolean("RecordData", Me.m_record)
            Return MyBase.Read(reader)
        End Function

    End Class

    Public Class GH_DataRecorderAttributes
        Inherits GH_Attributes(Of GH_DataRecorder)

        Public Sub New(owner As GH_DataRecorder)
            MyBase.New(owner)
        End Sub

        Private m_recordArea, m_eraseArea, m_nameArea As Rectangle

        ''' <summary>
        ''' Lays out three areas left to right from the pivot: a 24x24 record square, a name area as
        ''' wide as the nickname plus 20, and a 24x24 erase square. A nickname 30 wide gives Bounds
        ''' 24 + 50 + 24 = 98 wide and 24 high.
        ''' </summary>
        Protected Overrides Sub Layout()
            Dim w = GH_FontServer.MeasureString(Me.Owner.NickName, GH_FontServer.StandardAdjusted).Width

            Me.m_recordArea = New Rectangle(GH_Convert.ToPoint(Me.Pivot), New Size(24, 24))
            Me.m_nameArea = New Rectangle(Me.m_recordArea.Right, Me.m_recordArea.Top, w + 20, Me.m_recordArea.Height)
            Me.m_eraseArea = New Rectangle(Me.m_nameArea.Right, Me.m_nameArea.Top, 24, 24)

            Me.Bounds = Rectangle.Union(Me.m_recordArea, Me.m_eraseArea)

            ' Bounds is taken before this shrink, so the two buttons become 20x20 hit and icon
            ' areas inset from the capsule edge.
            Me.m_recordArea.Inflate(-2, -2)
            Me.m_eraseArea.Inflate(-2, -2)
        End Sub

        Private Shared m_iconRecordActive As Bitmap = My.Resources.Res_GUI.DataRecorder_RecordActive
        Private Shared m_iconRecordInactive As Bitmap = My.Resources.Res_GUI.DataRecorder_RecordInactive
        Private Shared m_iconClearActive As Bitmap = My.Resources.Res_GUI.DataRecorder_ClearActive
        Private Shared m_iconClearInactive As Bitmap = My.Resources.Res_GUI.DataRecorder_ClearInactive

        ''' <summary>
        ''' The two buttons get their own tooltips, and the name area falls back to the base
        ''' tooltip. A point outside all three leaves the event arguments unchanged.
        ''' </summary>
        Public Overrides Sub SetupTooltip(canvasPoint As PointF, e As GUI.GH_TooltipDisplayEventArgs)
            Dim pt = GH_Convert.ToPoint(canvasPoint)

            If Me.m_recordArea.Contains(pt) Then
                e.Title = "Data Recorder"
                e.Text = "Toggle data recording behaviour."
                If Me.Owner.RecordData Then
                    e.Icon = m_iconRecordActive
                    e.Description = "Recording is currently enabled"
                Else
                    e.Icon = m_iconRecordInactive
                    e.Description = "Recording is currently disabled"
                End If
                Return
            End If

            If Me.m_eraseArea.Contains(pt) Then
                e.Title = "Data Recorder"
                e.Text = "Destroy all recorded data."
                e.Icon = m_iconClearActive
                Return
            End If

            If Me.m_nameArea.Contains(pt) Then
                MyBase.SetupTooltip(canvasPoint, e)
                Return
            End If

        End Sub

        ''' <summary>
        ''' Hover state: 0 for none, 1 for the record button, 2 for the erase button; Render reads
        ''' it for the highlight box and the erase icon.
        ''' </summary>
        Private m_mouseover As Integer = 0

        Public Overrides Function RespondToMouseMove(sender As GUI.Canvas.GH_Canvas, e As GUI.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
            Dim pt = GH_Convert.ToPoint(e.CanvasLocation)
            ' Hover is only tracked while no button is pressed; drags and other moves go to the
            ' base handler.
            If e.Button = 0 Then
                If Me.m_recordArea.Contains(pt) Then
                    ' Invalidating only when the hover state changes avoids a repaint on every
                    ' mouse move.
                    If Me.m_mouseover <> 1 Then
                        Me.m_mouseover = 1
                        sender.Invalidate()
                    End If
                    ' Capture keeps mouse moves coming here while over a button, so leaving it can
                    ' reset the hover state; Release below hands events back.
                    Return GUI.Canvas.GH_ObjectResponse.Capture
                End If

                If Me.m_eraseArea.Contains(pt) Then
                    If Me.m_mouseover <> 2 Then
                        Me.m_mouseover = 2
                        sender.Invalidate()
                    End If
                    Return GUI.Canvas.GH_ObjectResponse.Capture
                End If

                If Me.m_mouseover <> 0 Then
                    Me.m_mouseover = 0
                    sender.Invalidate()
                End If

                Return GUI.Canvas.GH_ObjectResponse.Release
            End If

            Return MyBase.RespondToMouseMove(sender, e)
        End Function

        Public Overrides Function RespondToMouseDown(sender As GUI.Canvas.GH_Canvas, e As GUI.GH_CanvasMouseEvent) As GUI.Canvas.GH_ObjectResponse
            If e.Button = MouseButtons.Left Then
                Dim pt = GH_Convert.ToPoint(e.CanvasLocation)

                If Me.m_recordArea.Contains(pt) Then
                    ' The undo action is built before the flag changes, so it records the state
                    ' being left.
                    If Me.Owner.RecordData Then
                        Me.Owner.RecordUndoEvent("Stop recording", New GH_DataRecorderRecordSettingUndoAction(Me.Owner))
                        Me.Owner.RecordData = False
                    Else
                        Me.Owner.RecordUndoEvent("Start recording", New GH_DataRecorderRecordSettingUndoAction(Me.Owner))
                        Me.Owner.RecordData = True
                    End If
                    sender.Invalidate()
                    Return GUI.Canvas.GH_ObjectResponse.Handled
                End If

                If Me.m_eraseArea.Contains(pt) Then
                    ' With the record cleared and m_skipNext set, the solution expired next
                    ' outputs empty data instead of immediately re-recording the current input.
                    Me.Owner.DestroyRecordedData()
                    Me.Owner.ExpireSolution(True)
                    Return GUI.Canvas.GH_ObjectResponse.Handled
                End If
            End If

            Return MyBase.RespondToMouseDown(sender, e)
        End Function

        ''' <summary>
        ''' The wires channel draws the incoming wires. The objects channel draws a capsule coloured
        ''' by the runtime message level, then the icons and nickname.
        ''' </summary>
        Protected Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas, graphics As Graphics, channel As GUI.Canvas.GH_CanvasChannel)
            Select Case channel
                Case GUI.Canvas.GH_CanvasChannel.Wires
                    RenderIncomingWires(canvas.Painter, Me.Owner.Sources, Me.Owner.WireDisplay)
                Case GUI.Canvas.GH_CanvasChannel.Objects
                    Dim capsule As GUI.Canvas.GH_Capsule = Nothing

                    Select Case Me.Owner.RuntimeMessageLevel
                        Case GH_RuntimeMessageLevel.Warning
                            capsule = GUI.Canvas.GH_Capsule.CreateCapsule(Me.Bounds, GUI.Canvas.GH_Palette.Warning)
                        Case GH_RuntimeMessageLevel.Error
                            capsule = GUI.Canvas.GH_Capsule.CreateCapsule(Me.Bounds, GUI.Canvas.GH_Palette.Error)
                        Case Else
                            capsule = GUI.Canvas.GH_Capsule.CreateCapsule(Me.Bounds, GUI.Canvas.GH_Palette.Normal)
                    End Select
                    capsule.AddInputGrip(Me.InputGrip.Y)
                    capsule.AddOutputGrip(Me.OutputGrip.Y)

                    capsule.Render(graphics, Me.Selected, Me.Owner.Locked, Me.Owner.Hidden)

                    capsule.Dispose()
                    capsule = Nothing

                    ' ZoomFadeLow is used as an alpha in 0 to 255; at 0 the icons and text are
                    ' skipped. Icons take it as a fraction, so 255 draws them fully opaque and 128
                    ' draws them about half.
                    Dim alpha = GUI.Canvas.GH_Canvas.ZoomFadeLow

                    If alpha > 0 Then
                        If Me.m_mouseover = 1 Then GH_GraphicsUtil.RenderHighlightBox(graphics, Me.m_recordArea, 1)

                        If Me.Owner.RecordData Then
                            GH_GraphicsUtil.RenderCenteredIcon(graphics, Me.m_recordArea, m_iconRecordActive, alpha / 255.0)
                        Else
                            GH_GraphicsUtil.RenderCenteredIcon(graphics, Me.m_recordArea, m_iconRecordInactive, alpha / 255.0)
                        End If

                        ' The erase icon shows its active image only on hover, whereas the record
                        ' icon follows the RecordData state.
                        If Me.m_mouseover = 2 Then
                            GH_GraphicsUtil.RenderCenteredIcon(graphics, Me.m_eraseArea, m_iconClearActive, alpha / 255.0)
                        Else
                            GH_GraphicsUtil.RenderCenteredIcon(graphics, Me.m_eraseArea, m_iconClearInactive, alpha / 255.0)
                        End If

                        canvas.SetSmartTextRenderingHint()
                        Dim style = GUI.Canvas.GH_CapsuleRenderEngine.GetImpliedStyle(GUI.Canvas.GH_Palette.Normal, Me.Selected, Me.Owner.Locked, Me.Owner.Hidden)
                        Dim brush As New SolidBrush(Color.FromArgb(alpha, style.Text))
                        graphics.DrawString(Me.Owner.NickName, GH_FontServer.StandardAdjusted, brush, Me.m_nameArea, GH_TextRenderingConstants.CenterCenter)
                        brush.Dispose()
                    End If
            End Select
        End Sub

    End Class

    Public Class GH_DataRecorder
        Inherits GH_Param(Of IGH_Goo)
        Implements IGH_PreviewObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Data Recorder", "Rec", "Records data over time", "Params", "Util"))

            ' Recording is enabled for a new recorder.
            Me.m_recordData = True
        End Sub

        Public Overrides Sub CreateAttributes()
            If Me.m_attributes Is Nothing Then
                Me.m_attributes = New GH_DataRecorderAttributes(Me)
            End If
        End Sub

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_DataRecorder_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.dropdown
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{401AA475-997A-4139-991D-F980FFDCF908}")
            End Get
        End Property

        ''' <summary>
        ''' The magnitude is the limit and the sign says whether it is enabled; -10 means a limit of
        ''' 10 that is currently switched off.
        ''' </summary>
        Private m_dataLimit As Integer = -10
        ''' <summary>
        ''' Set by DestroyRecordedData so that the next collection discards its input instead of
        ''' recording it.
        ''' </summary>
        Private m_skipNext As Boolean = False
        Private m_recordData As Boolean
        ''' <summary>
        ''' History kept across solutions; the parameter's output is rebuilt from it on every
        ''' collection.
        ''' </summary>
        Private m_record As New GH_Structure(Of IGH_Goo)

        Protected Overrides Function InstantiateT() As IGH_Goo
            ' If called explicitly, just create an ObjectWrapper
            Return New GH_ObjectWrapper
        End Function
        Protected Overrides Sub OnVolatileDataCollected()
            ' Clearing m_data here makes this solution output nothing after an erase. The flag is
            ' reset, so only one collection is skipped.
            If Me.m_skipNext Then
                Me.m_data.Clear()
                Me.m_skipNext = False
                Return
            End If

            ' With recording off, the record is left as it is but is still trimmed and output
            ' below.
            If Me.m_recordData Then Me.m_record.MergeStructure(Me.m_data)

            ' Only a positive limit trims. With limit 10, a branch of 13 items loses indexes 0 to
            ' 2 and keeps the last 10. A branch of exactly 10 loses nothing, and null branches are
            ' skipped.
            If Me.m_dataLimit > 0 Then
                For i As Integer = 0 To Me.m_record.PathCount - 1
                    Dim branch = Me.m_record.Branches(i)
                    If branch IsNot Nothing Then
                        If branch.Count >= Me.m_dataLimit Then
                            branch.RemoveRange(0, branch.Count - Me.m_dataLimit)
                        End If
                    End If
                Next
            End If

            ' The outgoing data is replaced by the whole accumulated record rather than the input
            ' just collected.
            Me.m_data = Me.m_record.ShallowDuplicate()
        End Sub

        ''' <summary>
        ''' No range check: zero or any negative value disables trimming, and the menu treats the
        ''' sign as the on/off switch.
        ''' </summary>
        Public Property DataLimit As Integer
            Get
                Return Me.m_dataLimit
            End Get
            Set(value As Integer)
                Me.m_dataLimit = value
            End Set
        End Property

        Public Property RecordData As Boolean
            Get
                Return Me.m_recordData
            End Get
            Set(value As Boolean)
                Me.m_recordData = value
            End Set
        End Property

        ''' <summary>
        ''' Callers must expire the solution afterwards for the empty result to appear, as the erase
        ''' button does.
        ''' </summary>
        Public Sub DestroyRecordedData()
            Me.m_record.Clear()
            Me.m_skipNext = True
        End Sub

        ''' <summary>
        ''' Adds a checked Record Data item and a Record Limit submenu. The submenu has an enable
        ''' toggle, checked when the limit is positive, and a text box showing the limit's
        ''' magnitude.
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
            Menu_AppendItem(menu, "Record Data", AddressOf Menu_RecordData, True, Me.RecordData)
            Dim item = Menu_AppendItem(menu, "Record Limit")
            Menu_AppendItem(item.DropDown, "Enable data limit", AddressOf Menu_EnableDataLimit, True, Me.DataLimit > 0)
            Menu_AppendTextItem(item.DropDown, Math.Abs(Me.DataLimit).ToString, AddressOf Menu_DataLimitKeyDown, AddressOf Menu_DataLimitTextChanged, True)
            Menu_AppendSeparator(menu)

            MyBase.AppendAdditionalMenuItems(menu)
        End Sub
        ''' <summary>
        ''' Toggles recording with an undo record. Only the display is expired, because the flag
        ''' takes effect on the next collection.
        ''' </summary>
        Private Sub Menu_RecordData(sender As Object, e As EventArgs)
            If Me.RecordData Then
                Me.RecordUndoEvent("Stop Recording", New GH_DataRecorderRecordSettingUndoAction(Me))
                Me.RecordData = False
                Me.OnDisplayExpired(False)
            Else
                Me.RecordUndoEvent("Start Recording", New GH_DataRecorderRecordSettingUndoAction(Me))
                Me.RecordData = True
                Me.OnDisplayExpired(False)
            End If
        End Sub
        ''' <summary>
        ''' Negating flips the enabled state but keeps the magnitude, so 10 becomes -10 and back. A
        ''' limit of 0 stays 0 and so stays disabled.
        ''' </summary>
        Private Sub Menu_EnableDataLimit(sender As Object, e As EventArgs)
            If Me.DataLimit > 0 Then
                Me.RecordUndoEvent("Disable Data Limit")
                Me.DataLimit = -Me.DataLimit
            Else
                Me.RecordUndoEvent("Enable Data Limit")
                Me.DataLimit = -Me.DataLimit
            End If
            Me.ExpireSolution(True)
        End Sub
        ''' <summary>
        ''' On Enter, a parseable integer replaces the limit as typed, sign included, so entering a
        ''' negative number stores a disabled limit. An unchanged value records no undo and causes
        ''' no recomputation.
        ''' </summary>
        Private Sub Menu_DataLimitKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
            Dim value As Integer
            If e.KeyCode = Keys.Enter AndAlso GH_Convert.ToInt32(sender.Text, value, GH_Conversion.Both) Then
                If Me.DataLimit <> value Then
                    Me.RecordUndoEvent("Data Limit Change")
                    Me.DataLimit = value
                    Me.ExpireSolution(True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Only colours the text box to show whether the text parses as an integer; the limit
        ''' changes only on Enter.
        ''' </summary>
        Private Sub Menu_DataLimitTextChanged(sender As GH_MenuTextBox, text As String)
            Dim trial As Integer
            If GH_Convert.ToInt32(text, trial, GH_Conversion.Both) Then
                sender.TextBoxItem.ForeColor = System.Drawing.SystemColors.WindowText
            Else
                sender.TextBoxItem.ForeColor = System.Drawing.Color.Red
            End If
        End Sub


        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Clipping box and drawing are delegated to the base class's preview helpers, which work
        ''' from the parameter's data.
        ''' </summary>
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

        Private m_hidden As Boolean = False
        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return Me.m_hidden
            End Get
            Set(Value As Boolean)
                Me.m_hidden = Value
            End Set
        End Property

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' Stores the data limit with its sign, so the enabled state is kept along with the
            ' value.
            writer.SetBoolean("RecordData", Me.RecordData)
            writer.SetInt32("DataLimit", Me.DataLimit)
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Reads back the two settings under the keys written by Write before the base data.
            reader.TryGetBoolean("RecordData", Me.m_recordData)
            reader.TryGetInt32("DataLimit", Me.m_dataLimit)
            Return MyBase.Read(reader)
        End Function

    End Class

End Namespace
