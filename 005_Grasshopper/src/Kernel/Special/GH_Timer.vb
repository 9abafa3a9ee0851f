' Drives periodic recomputation of a Grasshopper document from a System.Threading.Timer. Each tick
' is checked on a worker thread and then marshalled to the editor's UI thread. There it expires
' the listed target objects and starts a new solution. The Locked flag decides whether the timer
' runs, and a shared abort flag can block every timer at once. The nested interaction class lets
' the user drag a wire from the timer to add or remove targets, and the targets are stored by Guid
' so they survive save and load.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Parameter whose single integer value is the tick interval in milliseconds. Locked means the
  ''' timer is stopped, so the Locked override and the Interval setter both reprogram m_timer.
  ''' </summary>
  Public Class GH_Timer
    Inherits GH_Param(Of GH_Integer)

#Region "Constructors"

    ''' <summary>
    ''' The base Locked is set directly rather than through the override, so a new timer starts
    ''' disabled without touching m_timer or creating the tray icon.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Timer", "Timer", "Provides a mechanism for updating solutions at specified intervals.", "Params", "Special"), False)
      Me.MutableNickName = False
      MyBase.Locked = True
    End Sub

#End Region

#Region "Standard tooling"

    Public Overrides Sub CreateAttributes()
      Me.Attributes = New GH_TimerAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Drawing.Bitmap
      Get
        Return My.Resources.Custom_24x24_Timer
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{5A2B0735-BA98-4b7d-A7D3-C1DFC04475AD}")
      End Get
    End Property

#End Region

#Region "Interval management"

    ''' <summary>
    ''' Tick period in milliseconds. Setting it reprograms m_timer at once, and values under 10 are
    ''' clamped after an error message is added. For example, assigning 5 reports the error and
    ''' stores 10.
    ''' </summary>
    Public Property Interval() As Integer
      Get
        Return m_interval
      End Get
      Set(ByVal value As Integer)
        If (value < 10) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Interval cannot be less than 10 milliseconds")
        End If
        value = Math.Max(value, 10)
        m_interval = value
        ' When locked, the due time is infinite, so the new period is recorded without the timer
        ' firing. When unlocked, the first tick comes one full interval after the change.
        If (Me.Locked) Then
          m_timer.Change(m_infinite, value)
        Else
          m_timer.Change(value, value)
        End If
      End Set
    End Property
    ''' <summary>
    ''' The default of 1000 ms applies until an input, a menu choice or a file read replaces it.
    ''' </summary>
    Private m_interval As Integer = 1000

#End Region

#Region "IGH_Param Properties"

    ''' <summary>
    ''' Locked doubles as the running switch: unlocked starts ticking and locked stops it.
    ''' </summary>
    Public Overrides Property Locked() As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(ByVal value As Boolean)
        ' Returns early on no change, so re-applying the same state neither restarts the countdown
        ' nor shows the tray icon again.
        If (MyBase.Locked = value) Then Return
        MyBase.Locked = value
        ' Enabling ensures the shared tray icon exists before the first tick can fire.
        If (Not MyBase.Locked) Then
          EnsureNotifyIcon()
          m_timer.Change(Me.Interval, Me.Interval)
        Else
          m_timer.Change(m_infinite, Me.Interval)
        End If
      End Set
    End Property

#End Region

#Region "New Properties"

    ''' <summary>
    ''' Flag the attributes can use to show or hide target wires; it is toggled from the menu and
    ''' persisted in Write/Read.
    ''' </summary>
    Public Property DrawWires() As Boolean
      Get
        Return m_drawwires
      End Get
      Set(ByVal value As Boolean)
        m_drawwires = value
      End Set
    End Property
    Private m_drawwires As Boolean = True

#End Region

#Region "IGH_Param Data management"

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Produces text such as "Timer (disabled) 1000ms", reporting Locked as enabled or disabled.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Dim state As String = "enabled"
        If (Me.Locked) Then state = "disabled"
        Return String.Format("Timer ({0}) {1}ms", state, Me.Interval)
      End Get
    End Property

    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function

    Public Overrides ReadOnly Property Kind() As Grasshopper.Kernel.GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' With no input, the parameter's own interval becomes its single data item. That keeps
    ''' OnVolatileDataCollected on the same path whether or not a value is wired in.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Append(New GH_Integer(Me.Interval))
    End Sub

    ''' <summary>
    ''' Only the first item of the first branch is used. Extra items raise an error but are
    ''' otherwise ignored.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If (m_data.DataCount > 1) Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Timer object only accepts a single interval number")
      End If
      ' A null first item disables the timer instead of changing the interval.
      If (Not m_data.Branches(0)(0) Is Nothing) Then
        Me.Interval = m_data.Branches(0)(0).Value
      Else
        Me.Locked = True
      End If
    End Sub

#End Region

#Region "Targets"

    Public Sub AddTarget(ByVal target_object As IGH_DocumentObject)
      AddTarget(target_object.InstanceGuid)
    End Sub

    ''' <summary>
    ''' Duplicates are ignored, so each Guid appears at most once in the list.
    ''' </summary>
    Public Sub AddTarget(ByVal target_object_id As Guid)
      If (m_target_ids.Contains(target_object_id)) Then Return
      m_target_ids.Add(target_object_id)
    End Sub

    Public Sub RemoveTarget(ByVal target_object As IGH_DocumentObject)
      RemoveTarget(target_object.InstanceGuid)
    End Sub

    ''' <summary>
    ''' Removing an id that is not listed does nothing.
    ''' </summary>
    Public Sub RemoveTarget(ByVal target_object_id As Guid)
      If Not (m_target_ids.Contains(target_object_id)) Then Return
      m_target_ids.Remove(target_object_id)
    End Sub

    Public ReadOnly Property TargetCount() As Integer
      Get
        Return m_target_ids.Count
      End Get
    End Property

    ''' <summary>
    ''' Drops empty Guids and ids that no longer resolve to an object in the owning document.
    ''' </summary>
    Public Sub CleanTargetList()
      Dim doc As GH_Document = Me.OnPingDocument
      ' Without a document, Target returns Nothing for every index, so this early return keeps the
      ' whole list from being wiped.
      If (doc Is Nothing) Then Return

      ' Walks backwards so that RemoveAt does not shift entries that have not been checked yet.
      For i As Integer = m_target_ids.Count - 1 To 0 Step -1
        If (m_target_ids(i) = Guid.Empty) Then
          m_target_ids.RemoveAt(i)
          Continue For
        End If
        If (Me.Target(i) Is Nothing) Then
          m_target_ids.RemoveAt(i)
          Continue For
        End If
      Next
    End Sub

    Default Public ReadOnly Property TargetID(ByVal index As Integer) As Guid
      Get
        Return m_target_ids(index)
      End Get
    End Property

    ''' <summary>
    ''' Resolves the stored Guid through the owning document at each call. It returns Nothing when
    ''' there is no document or the object is gone.
    ''' </summary>
    Public ReadOnly Property Target(ByVal index As Integer) As IGH_DocumentObject
      Get
        Dim doc As GH_Document = Me.OnPingDocument
        If (doc Is Nothing) Then Return Nothing
        Return doc.FindObject(m_target_ids(index), True)
      End Get
    End Property

    ''' <summary>
    ''' Targets that cannot be resolved are skipped. Each found object is expired with False,
    ''' leaving the recompute to the single NewSolution call in TimerCallback.
    ''' </summary>
    Public Sub ExpireTargets()
      For i As Integer = 0 To Me.TargetCount - 1
        Dim obj As IGH_DocumentObject = Me.Target(i)
        If (obj Is Nothing) Then Continue For
        obj.ExpireSolution(False)
      Next
    End Sub

#End Region

#Region "Menu"

    ''' <summary>
    ''' Builds the context menu: disconnect items, an Enabled toggle, an Interval submenu with
    ''' presets and a free-text box, and the Draw wires toggle.
    ''' </summary>
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)

      Me.Menu_AppendDisconnectAll(iMenu)
      Me.Menu_AppendDisconnectIndividual(iMenu)
      GH_DocumentObject.Menu_AppendSeparator(iMenu)

      ' The Enabled item is shown checked when the timer is not locked.
      GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Enabled", New EventHandler(AddressOf Menu_Enabled_Clicked), Nothing, Nothing, True, Not Me.Locked)

      Dim menu_interval As ToolStripMenuItem = GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Interval", Nothing, Nothing, Nothing, True, False)
      ' Each preset stores its millisecond value in the item's Tag, which
      ' Menu_IntervalPreset_Clicked reads back with DirectCast.
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "100 ms", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 100, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "200 ms", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 200, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "500 ms", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 500, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "1 second", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 1000, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "2 seconds", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 2000, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "5 seconds", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 5000, True, False)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu_interval.DropDown, "10 seconds", New EventHandler(AddressOf Menu_IntervalPreset_Clicked), Nothing, 10000, True, False)
      ' The text box is pre-filled with the current interval and commits through
      ' Menu_Interval_KeyDown.
      GH_DocumentObject.Menu_AppendGenericTextItem(menu_interval.DropDown, Me.Interval.ToString(), New GH_MenuTextBoxCollection.KeyDownEventHandler(AddressOf Menu_Interval_KeyDown), Nothing, True, -1, True)

      GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Draw wires", New EventHandler(AddressOf Menu_DrawWires_Clicked), My.Resources.View_SpecialWires, Nothing, True, Me.DrawWires)

    End Sub

    ''' <summary>
    ''' Flips the running state and expires this object with a recompute, so the collected data and
    ''' the description are refreshed.
    ''' </summary>
    Private Sub Menu_Enabled_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.Locked = Not Me.Locked
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Goes through the Interval setter, so the same clamping and timer reprogramming apply as for
    ''' typed values.
    ''' </summary>
    Private Sub Menu_IntervalPreset_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim menu_item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
      Me.Interval = DirectCast(menu_item.Tag, Integer)
      GH_InstanceServer.RegenCanvas()
    End Sub

    Private Sub Menu_Interval_KeyDown(ByVal sender As GH_MenuTextBoxCollection, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter, Keys.Return
          Dim new_interval As Integer = Me.Interval
          ' The current interval is used as the fallback. If the text cannot be converted to an
          ' integer, nothing changes.
          If (GH_Convert.ToInt32(sender.Text, new_interval, GH_Conversion.Both)) Then
            Me.Interval = new_interval
            GH_InstanceServer.RegenCanvas()
          End If

        ' Escape and Cancel are accepted but take no action.
        Case Keys.Escape, Keys.Cancel
      End Select
    End Sub

    Private Sub Menu_DrawWires_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.DrawWires = Not Me.DrawWires
      GH_InstanceServer.RegenCanvas()
    End Sub

#End Region

#Region "HTML help"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim HTML As New GUI.HTML.GH_HtmlFormatter
      HTML.Title = "Timer Object"
      HTML.ContactURI = "timer.support@company.example"

      HTML.Description = "Timers are object which fire update events at specified intervals. This process is reasonably dangerous since updates might occur when you do not expect them, so please be careful when using them, and only use a timer when you have no other option. <BR><BR>" & lf & _
                         "By default a new timer is not enabled. You can enable it by double clicking on the object or via the context menu. However, enabling a timer is no guarantee that it will fire update events. <BR><BR> " & lf & _
                         "First, there is a global Timer Abort which has the power to disable all timers in Grasshopper. Whenever a timer is enabled for the first time, the Global Abort will appear in the Windows notification bar. When the icon is green, it means the Global Abort is off and timers are allowed to fire events. When the icon is red, all timers are blocked. Blocked timers are displayed with a red icon instead of the timer icon on the canvas. Double clicking on the notification icon on the windows taskbar will toggle the Global Abort state. <BR><BR>" & lf & _
                         "Secondly, timers only fire events when they can make a difference. Before a timer will tell Grasshopper to recompute the solution it will erase certain objects. These are called the target of the timer object. You can add a target to a timer by click+dragging from the arrow area to the right of the timer. Drag the wire onto another object, and it will be added to the target list. You can remove objects from the target list by tracing over an existing target wire while holding the Control key."

      HTML.AddRemark("Timer intervals are specified in milliseconds. It is at present not possible to specify an interval shorter than 10 milliseconds.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Timers accept an interval override as input, but you are only allowed to supply a single interval number.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      Return HTML.HtmlFormat
    End Function

#End Region

#Region "Runtime"

    ''' <summary>
    ''' Parameterless signature used to marshal a tick onto the editor's UI thread with BeginInvoke.
    ''' </summary>
    Private Delegate Sub TimerDelegate()

    ''' <summary>
    ''' Worker-thread half of a tick. It only checks conditions and queues the parameterless
    ''' TimerCallback overload on the editor's thread.
    ''' </summary>
    Private Sub TimerCallback(ByVal state As Object)
      'We run in the background thread at this point!
      'Do not modify GH_Document or GH_Timer objects AT ALL.

      If (GH_Timer.GlobalAbort) Then Return
      ' No queued work is produced while there are no targets, so an enabled timer without targets
      ' never starts solutions.
      If (m_target_ids Is Nothing) Then Return
      If (m_target_ids.Count = 0) Then Return

      ' BeginInvoke needs a live window handle. A disposed, handle-less or hidden editor makes the
      ' tick be dropped rather than queued.
      Dim editor As GH_DocumentEditor = GH_InstanceServer.DocumentEditor
      If (editor Is Nothing) Then Return
      If (editor.IsDisposed) Then Return
      If (Not editor.IsHandleCreated) Then Return
      If (Not editor.Visible) Then Return

      ' BeginInvoke does not wait, so the worker thread returns at once and the UI-thread call
      ' runs later.
      editor.BeginInvoke(New TimerDelegate(AddressOf TimerCallback))
    End Sub

    ''' <summary>
    ''' UI-thread half of a tick. By now the document may be gone, or a solution may be running, so
    ''' both are re-checked.
    ''' </summary>
    Private Sub TimerCallback()
      'We now run in the main thread. We can modify things without 
      'locking or so. 

      Dim doc As GH_Document = Me.OnPingDocument
      If (doc Is Nothing) Then Return

      ' A tick that arrives while the document is processing is dropped. The timer keeps its
      ' schedule and tries again on the next period.
      If (doc.SolutionState = GH_ProcessStep.Process) Then Return

      'Stop the timer while the solution is recomputed.
      m_timer.Change(m_infinite, m_infinite)

      Dim editor As GH_DocumentEditor = GH_InstanceServer.DocumentEditor
      If (editor IsNot Nothing) Then editor.SetStatusBarEvent(New GH_RuntimeMessage(String.Format("Timer event: {0}", DateTime.Now.ToLongTimeString), GH_RuntimeMessageType.Info, "Timer"))

      ' Targets are expired before NewSolution, so the solution recomputes them.
      Me.ExpireTargets()
      doc.NewSolution(False)

      ' Restarts with a full interval counted from the end of the solution. A 1000 ms timer whose
      ' solution takes 300 ms therefore fires about every 1300 ms. A locked timer stays stopped.
      If (Not Me.Locked) Then m_timer.Change(m_interval, m_interval)
    End Sub

#End Region

#Region "Global timer block management"

    ''' <summary>
    ''' The icon is shared by all timers and created only once. Later calls return early, so
    ''' handlers are never attached twice.
    ''' </summary>
    Private Shared Sub EnsureNotifyIcon()
      If Not (notify_icon Is Nothing) Then Return

      notify_icon = New NotifyIcon
      notify_icon.BalloonTipIcon = ToolTipIcon.Info
      notify_icon.BalloonTipText = "Double click here to toggle global timer block for Grasshopper."
      notify_icon.BalloonTipTitle = "Grasshopper timer block"

      FixNotifyIconUI()

      AddHandler notify_icon.MouseDoubleClick, AddressOf AbortIconClick
      notify_icon.Visible = True
      notify_icon.ShowBalloonTip(2000)
    End Sub

    ''' <summary>
    ''' Hides the icon but keeps the instance, so a later EnsureNotifyIcon call returns without
    ''' making it visible again.
    ''' </summary>
    Public Shared Sub DestroyNotifyIcon()
      If (notify_icon Is Nothing) Then Return
      notify_icon.Visible = False
    End Sub

    ''' <summary>
    ''' Process-wide block read by every timer's worker-thread callback; only a double click on the
    ''' tray icon changes it.
    ''' </summary>
    Public Shared ReadOnly Property GlobalAbort() As Boolean
      Get
        Return b_abort
      End Get
    End Property

    ''' <summary>
    ''' Toggles the block for all timers, updates the icon's text and image, and repaints the
    ''' canvas.
    ''' </summary>
    Private Shared Sub AbortIconClick(ByVal sender As Object, ByVal e As MouseEventArgs)
      b_abort = Not b_abort
      FixNotifyIconUI()
      GH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' Picks the icon file under the plugin directory's Icons folder according to the abort state.
    ''' </summary>
    Private Shared Sub FixNotifyIconUI()
      Dim file As String = GH_InstanceServer.PluginDirectory & "\Icons\"

      If (b_abort) Then
        notify_icon.Text = "Timers are blocked"
        file &= "GH_BlockTimers.ico"
      Else
        notify_icon.Text = "Timers are free"
        file &= "GH_UnblockTimers.ico"
      End If

      ' If the icon file is missing, a system icon is used instead, chosen by the same abort
      ' state.
      If (IO.File.Exists(file)) Then
        notify_icon.Icon = New Drawing.Icon(file)
      Else
        If (b_abort) Then
          notify_icon.Icon = SystemIcons.Error
        Else
          notify_icon.Icon = SystemIcons.Information
        End If
      End If
    End Sub

#End Region

#Region "I/O"

    ''' <summary>
    ''' The enabled flag is written as the inverse of Locked. Targets are written as a count
    ''' followed by indexed Guids.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("TimerEnabled", Not Me.Locked)
      writer.SetBoolean("TimerWires", Me.DrawWires)
      writer.SetInt32("TimerInterval", Me.Interval)

      writer.SetInt32("TargetCount", m_target_ids.Count)
      For i As Integer = 0 To m_target_ids.Count - 1
        writer.SetGuid("Target", i, m_target_ids(i))
      Next

      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' The list is cleared first, so reading into an existing timer replaces its targets instead of
    ''' merging them.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_target_ids.Clear()

      ' The order matters here. Locking before the interval is applied keeps the Interval setter
      ' from starting the timer, and the stored enabled state is applied last.
      Me.Locked = True
      Me.DrawWires = reader.GetBoolean("TimerWires")
      Me.Interval = reader.GetInt32("TimerInterval")
      Me.Locked = Not reader.GetBoolean("TimerEnabled")

      ' Ids pass through AddTarget, so duplicate entries in the file collapse into one.
      Dim targetcount As Integer = reader.GetInt32("TargetCount")
      For i As Integer = 0 To targetcount - 1
        Me.AddTarget(reader.GetGuid("Target", i))
      Next

      Return MyBase.Read(reader)
    End Function

#End Region

    ''' <summary>
    ''' Minus one is the infinite period for System.Threading.Timer, which stops it. It must be
    ''' declared before m_timer, because field initializers run in order.
    ''' </summary>
    Private m_infinite As Integer = -1
    Private m_target_ids As New List(Of Guid)
    ''' <summary>
    ''' Built stopped, with infinite due time and period. Only Locked, Interval and the UI-thread
    ''' callback start or stop it.
    ''' </summary>
    Private m_timer As New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf TimerCallback), Nothing, m_infinite, m_infinite)
    Private Shared b_abort As Boolean = False
    Private Shared notify_icon As NotifyIcon = Nothing

#Region "Timer interaction"

    ''' <summary>
    ''' Mouse interaction that draws a wire from the timer's output grip to the cursor. On release
    ''' it adds or removes the object under the cursor as a target.
    ''' </summary>
    Public Class GH_TimerTargetInteraction
      Inherits GH_AbstractInteraction

      Public Sub New(ByVal timer As GH_Timer, ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent)
        MyBase.New(canvas, e, True)
        m_timer = timer
      End Sub

      ''' <summary>
      ''' Each move re-picks the object under the cursor and redraws the canvas with the wire and a
      ''' highlight box.
      ''' </summary>
      Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        MyBase.RespondToMouseMove(sender, e)
        ' The base call runs first, and an inactive interaction ignores the move.
        If (Not Me.IsActive) Then Return GH_ObjectResponse.Ignore

        Dim doc As GH_Document = Me.Owner.Document
        If (doc Is Nothing) Then Return GH_ObjectResponse.Ignore

        m_target = doc.FindObject(e.CanvasLocation, 10)
        ' The search uses a 10-unit radius around the cursor. Other timers are never accepted as
        ' targets.
        If (m_target Is Nothing) Then

        ElseIf (TypeOf (m_target) Is GH_Timer) Then
          m_target = Nothing
        End If

        ' Over an object, the wire ends at the point on its bounds returned by BoxClosestArcPoint
        ' from the grip; otherwise it ends at the cursor.
        Dim pt_A As PointF = m_timer.Attributes.OutputGrip
        Dim pt_B As PointF = e.CanvasLocation

        If (Not m_target Is Nothing) Then
          pt_B = GH_GraphicsUtil.BoxClosestArcPoint(pt_A, m_target.Attributes.Bounds)
        End If

        Try
          ' Drawing happens only when the canvas agrees to regenerate.
          If (sender.Regen_Instantiate) Then
            sender.Regen_DrawBackGround()
            sender.Regen_DrawMiddleGround()
            sender.Regen_DrawWidgets()
            sender.Graphics.SmoothingMode = SmoothingMode.HighQuality
            Dim dark As Color = Color.Black
            Dim light As Color = Color.FromArgb(100, 255, 255, 255)
            ' Holding Control alone colours the wire and highlight red, the same test
            ' RespondToMouseUp uses to choose removal over adding.
            If (Control.ModifierKeys = Keys.Control) Then
              dark = Color.DarkRed
              light = Color.FromArgb(100, 255, 0, 0)
            End If
            If Not (m_target Is Nothing) Then
              Dim bnds As Rectangle = GH_Convert.ToRectangle(m_target.Attributes.Bounds)
              bnds.Inflate(2, 2)
              Using fill As New SolidBrush(light)
                sender.Graphics.FillRectangle(fill, bnds)
              End Using
              Using edge As New Pen(dark)
                sender.Graphics.DrawRectangle(edge, bnds)
              End Using
            End If
            GH_TimerAttributes.RenderTimerConnection(sender.Graphics, pt_A, pt_B, dark)
            sender.Regen_Finalize()
          End If
        Catch ex As Exception
          ' Drawing errors are reported with both wire end points and end the interaction after
          ' finalizing the canvas.
          ASSERT(New Guid("{CF19BBEE-12C2-4686-BEAF-63072829E217}"), "An error occured during TimerWire drawing: " & ex.Message & lf & "Data dump:" & lf & String.Format("pt_A({0},{1})", pt_A.X, pt_A.Y) & lf & String.Format("pt_B({0},{1})", pt_B.X, pt_B.Y))
          sender.Regen_Finalize()
          Return GH_ObjectResponse.Release
        End Try

        Return GH_ObjectResponse.Ignore
      End Function

      ''' <summary>
      ''' Control alone removes the picked object, and any other modifier state adds it. The layout
      ''' is expired so the timer's wires are redrawn.
      ''' </summary>
      Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

        If Not (m_target Is Nothing) Then
          If (Control.ModifierKeys = Keys.Control) Then
            m_timer.RemoveTarget(m_target)
          Else
            m_timer.AddTarget(m_target)
          End If
          m_timer.Attributes.ExpireLayout()
        End If

        Return GH_ObjectResponse.Release
      End Function

      ''' <summary>
      ''' Escape forgets the pending target before releasing, so no target change happens.
      ''' </summary>
      Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
        Select Case e.KeyCode
          Case Keys.Escape, Keys.Cancel
            m_target = Nothing
            Return GH_ObjectResponse.Release
        End Select
        Return GH_ObjectResponse.Ignore
      End Function

      Private m_timer As GH_Timer
      Private m_target As IGH_DocumentObject
    End Class

#End Region

  End Class

End Namespace
