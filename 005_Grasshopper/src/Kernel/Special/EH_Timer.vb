' Implements a canvas parameter that, while enabled, periodically expires a list of target objects
' and asks their definition for a new solution. A System.Threading.Timer fires on a pool thread,
' checks the shared global block flag and the target list, then marshals through BeginInvoke to a
' UI-thread handler. That handler stops the timer, expires the targets, solves, and restarts the
' timer only if the object is still enabled. Targets are stored as instance GUIDs and resolved on
' demand. They are edited by the nested drag interaction and saved and restored by Write and Read.
' A single shared tray icon holds the block flag for every timer instance.
Imports System.Linq
Imports System.Collections.Generic
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Plugin

Imports System.IO

Namespace Grasshopper.Kernel.Special

  Public Class EH_Timer : Inherits EH_Param(Of EH_Integer)

    ''' <summary>
    ''' Drag interaction that starts at the timer's arrow area and draws a wire to the object under
    ''' the cursor. Mouse moves only preview the wire, and the target list changes only on mouse up.
    ''' </summary>
    Public Class EH_TimerTargetInteraction : Inherits EH_AbstractInteraction

      Private m_timer As EH_Timer
      ''' <summary>
      ''' Last object found under the cursor by RespondToMouseMove, and the one RespondToMouseUp
      ''' adds or removes; Nothing means nothing is committed.
      ''' </summary>
      Private m_target As IEH_DefinitionObject
      Public Sub New(ByVal timer As EH_Timer, ByVal canvas As EH_Canvas, ByVal e As EH_CanvasMouseEvent)
        MyBase.New(canvas, e, True)
        m_timer = timer
      End Sub

      Public Overrides Function RespondToMouseMove(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
        MyBase.RespondToMouseMove(sender, e)
        ' Once the base class reports the interaction inactive, no pick or drawing happens.
        If Not Me.IsActive Then Return EH_ObjectResponse.Ignore

        Dim pDef As EH_Definition = EH_InstanceServer.ActiveDefinition
        If (pDef Is Nothing) Then Return EH_ObjectResponse.Ignore

        m_target = pDef.FindObject(e.CanvasLocation, 10.0F)
        ' Finding nothing leaves m_target as Nothing, so the wire simply follows the cursor.
        If (m_target Is Nothing) Then

        ElseIf TypeOf m_target Is EH_Timer Then
          'We don't support connecting to other timers.
          m_target = Nothing
        End If

        ' The wire always starts at the timer's output grip, whether or not a target is under the
        ' cursor.
        Dim ptA As PointF = m_timer.Attributes.OutputGrip
        Dim ptB As PointF = e.CanvasLocation

        If Not m_target Is Nothing Then
          'Target a point on the target bounding box nearest to the output.
          ptB = EH_GraphicsUtil.BoxClosestArcPoint(ptA, m_target.Attributes.BoundingBox)
        End If

        Try
          ' Layers are redrawn and the frame finalized only when Regen_Instantiate succeeds;
          ' otherwise this move draws nothing.
          If sender.Regen_Instantiate() Then
            sender.Regen_DrawBackGround()
            sender.Regen_DrawMiddleGround()
            sender.Regen_DrawWidgets()

            sender.Graphics.SmoothingMode = SmoothingMode.HighQuality

            Dim colorPen As Color = Color.Black
            Dim colorFill As Color = Color.FromArgb(100, 255, 255, 255)
            ' Holding exactly Control (no other modifier) switches to removal colours;
            ' RespondToMouseUp uses the same test, so the preview matches what release will do.
            If Control.ModifierKeys = Keys.Control Then
              colorPen = Color.DarkRed
              colorFill = Color.FromArgb(100, 255, 0, 0)
            End If

            If Not m_target Is Nothing Then
              Dim target As Rectangle = EH_Convert.ToRectangle(m_target.Attributes.BoundingBox)
              ' Grows the box by 2 on each side so the highlight outline surrounds the object
              ' instead of covering its edge.
              target.Inflate(2, 2)
              Using fillBrush As New SolidBrush(colorFill)
                sender.Graphics.FillRectangle(fillBrush, target)
              End Using
              Using edgePen As New Pen(colorPen)
                sender.Graphics.DrawRectangle(edgePen, target)
              End Using
            End If

            EH_TimerAttributes.RenderTimerConnection(sender.Graphics, ptA, ptB, colorPen)

            sender.Regen_Finalize()
          End If

        Catch ex As Exception
          ' A drawing failure is reported with both wire endpoints; the frame is still finalized
          ' and the interaction released, so the canvas is not left mid-regen.
          ASSERT_Util.ASSERT( _
            New Guid("{CF19BBEE-12C2-4686-BEAF-63072829E217}"), _
            "An error occured during TimerWire drawing: " & ex.Message & ASSERT_Util.lf & _
            "Data dump:" & ASSERT_Util.lf & _
            String.Format("pt_A({0},{1})", ptA.X, ptA.Y) & ASSERT_Util.lf & _
            String.Format("pt_B({0},{1})", ptB.X, ptB.Y))

          sender.Regen_Finalize()
          Return EH_ObjectResponse.Release
        End Try

        Return EH_ObjectResponse.Ignore
      End Function

      Public Overrides Function RespondToMouseUp(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
        ' Control at release removes the target, otherwise it is added; AddTarget ignores
        ' duplicates, so re-dragging onto an existing target changes nothing. ExpireLayout makes
        ' the attributes lay out again for the changed list.
        If Not m_target Is Nothing Then
          If Control.ModifierKeys = Keys.Control Then
            m_timer.RemoveTarget(m_target)
          Else
            m_timer.AddTarget(m_target)
          End If
          m_timer.Attributes.ExpireLayout()
        End If
        Return EH_ObjectResponse.Release
      End Function

      Public Overrides Function RespondToKeyDown(ByVal sender As EH_Canvas, ByVal e As KeyEventArgs) As EH_ObjectResponse
        Select Case e.KeyCode
          ' Clearing m_target before releasing means a cancelled drag never touches the target
          ' list.
          Case Keys.Escape, Keys.Cancel
            m_target = Nothing
            Return EH_ObjectResponse.Release
        End Select
        Return EH_ObjectResponse.Ignore
      End Function
    End Class

#Region " Static GlobalAbort "
    ''' <summary>
    ''' Shared across all timer instances: when True, every TimerCallback returns immediately.
    ''' </summary>
    Private Shared b_abort As Boolean = False
    Private Shared notify_icon As NotifyIcon

    ''' <summary>
    ''' Lazily creates one tray icon the first time any timer is enabled, wires its double click to
    ''' toggle the block, and shows its balloon tip for 2000 ms.
    ''' </summary>
    Private Shared Sub EnsureNotifyIcon()
      If notify_icon Is Nothing Then

        notify_icon = New NotifyIcon
        notify_icon.BalloonTipIcon = ToolTipIcon.Info
        notify_icon.BalloonTipText = "Double click here to toggle global timer block for Grasshopper."
        notify_icon.BalloonTipTitle = "Grasshopper timer block"
        FixNotifyIconUI()
        AddHandler notify_icon.MouseDoubleClick, AddressOf AbortIconClick
        notify_icon.Visible = True
        notify_icon.ShowBalloonTip(2000)
      End If
    End Sub
    ''' <summary>
    ''' Only hides the icon; the field keeps its instance, so EnsureNotifyIcon will not create or
    ''' show a new one afterwards.
    ''' </summary>
    Public Shared Sub DestroyNotifyIcon()
      If notify_icon Is Nothing Then Return
      notify_icon.Visible = False
    End Sub

    Public Shared ReadOnly Property GlobalAbort() As Boolean
      Get
        Return b_abort
      End Get
    End Property
    ''' <summary>
    ''' Flips the shared block flag, updates the tray tooltip and icon, and regenerates the canvas
    ''' so timers redraw in their blocked or free state.
    ''' </summary>
    Private Shared Sub AbortIconClick(ByVal sender As Object, ByVal e As MouseEventArgs)
      b_abort = Not b_abort
      FixNotifyIconUI()
      EH_InstanceServer.RegenCanvas()
    End Sub

    Private Shared Sub FixNotifyIconUI()
      ' Icon files are looked up in an Icons folder under the base directory; if the file is
      ' missing, a stock system icon for the same state is used.
      Dim iconPath As String = EH_InstanceServer.BaseDirectory & "\Icons\"

      If b_abort Then
        notify_icon.Text = "Timers are blocked"
        iconPath &= "GH_BlockTimers.ico"

      Else
        notify_icon.Text = "Timers are free"
        iconPath &= "GH_UnblockTimers.ico"
      End If

      If IO.File.Exists(iconPath) Then
        notify_icon.Icon = New Icon(iconPath)
      Else
        If b_abort Then
          notify_icon.Icon = SystemIcons.Error
        Else
          notify_icon.Icon = SystemIcons.Information
        End If
      End If

    End Sub
#End Region

    ''' <summary>
    ''' Milliseconds between ticks; the Interval setter never stores less than 50.
    ''' </summary>
    Private m_interval As Integer
    Private m_enabled As Boolean
    Private m_drawwires As Boolean
    ''' <summary>
    ''' Holds -1, which System.Threading.Timer.Change treats as an infinite due time or period, i.e.
    ''' the timer stays stopped.
    ''' </summary>
    Private m_infinite As Integer
    ''' <summary>
    ''' Instance GUIDs of target objects, kept free of duplicates by AddTarget.
    ''' </summary>
    Private m_target_ids As List(Of Guid)
    Private m_timer As Threading.Timer
    Public Sub New()
      MyBase.New(New EH_InstanceDescription("Timer", "Timer", "Provides a mechanism for updating solutions at specified intervals.", "Params", "Special"), False)

      m_interval = 1000
      m_enabled = False
      m_drawwires = True
      m_infinite = -1
      m_target_ids = New List(Of Guid)

      ' Created dormant: with an infinite due time the callback never runs until Enabled or
      ' Interval restarts it.
      m_timer = New System.Threading.Timer(AddressOf TimerCallback, Nothing, m_infinite, m_infinite)

      Me.MutableNickName = False
    End Sub

    Public Overrides Function CreateStandAloneAttributes() As Boolean
      ' Existing attributes only trigger an assert; they are still replaced by new timer
      ' attributes.
      If Me.Attributes IsNot Nothing Then
        ASSERT_Util.ASSERT(New Guid("{3962B4BF-20F3-493f-B5FE-FBC86A932129}"), "Attribues already exist")
      End If
      UpdateAttributes(New EH_TimerAttributes(Me))
      Return True
    End Function

    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Custom_24x24_Timer
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{5A2B0735-BA98-4b7d-A7D3-C1DFC04475AD}")
      End Get
    End Property
    Public Overrides ReadOnly Property ExposeInUI() As Boolean
      Get
        Return True
      End Get
    End Property

#Region " Properites "

    Public Property Interval() As Integer
      Get
        Return m_interval
      End Get
      Set(ByVal value As Integer)
        ' Values below 50 raise an error message and are then clamped, e.g. 20 is stored as 50.
        If value < 50 Then
          AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Interval cannot be less than 50 milliseconds")
        End If
        value = System.Math.Max(value, 50)

        m_interval = value
        ' A running timer restarts with the new value as both due time and period; a stopped one
        ' keeps an infinite due time, so changing the interval never starts it.
        If Me.Enabled Then
          m_timer.Change(value, value)
        Else
          m_timer.Change(m_infinite, value)
        End If
      End Set
    End Property

    Public Property Enabled() As Boolean
      Get
        Return m_enabled
      End Get
      Set(ByVal value As Boolean)
        ' The early return keeps a repeated assignment from showing the tray icon again or
        ' resetting the running timer's schedule.
        If m_enabled = value Then Return
        m_enabled = value

        If (m_enabled = True) Then
          EnsureNotifyIcon()
          m_timer.Change(Me.Interval, Me.Interval)
        Else
          m_timer.Change(m_infinite, Me.Interval)
        End If
      End Set
    End Property

    Public Property DrawWires() As Boolean
      Get
        Return m_drawwires
      End Get
      Set(ByVal value As Boolean)
        m_drawwires = value
      End Set
    End Property

#End Region

    Public Overrides ReadOnly Property IsBakeCapable() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Dim active_text As String = "enabled"
        If Enabled = False Then active_text = "disabled"
        ' Produces text such as "Timer (disabled) 1000ms".
        Return String.Format("Timer ({0}) {1}ms", active_text, Interval)
      End Get
    End Property
    Protected Overrides Function VolatileDataDescription() As String
      Return Nothing
    End Function
    Public Overrides ReadOnly Property Kind(Optional ByVal bForceRecompute As Boolean = False) As EH_ParamKind
      Get
        Return EH_ParamKind.floating
      End Get
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      ' With no input, the volatile data is the current interval as a single integer, so
      ' OnVolatileDataCollected writes back the same value.
      m_VolatileData.Append(New EH_Integer(Interval))
    End Sub
    Protected Overrides Sub OnVolatileDataCollected()
      ' More than one value only raises an error; only the first item of the first branch is used.
      If m_VolatileData.DataCount > 1 Then
        AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Timer object only accepts a single interval number")
      End If

      ' A non-null first item becomes the interval through the setter, so an input of 10 is
      ' clamped to 50 with an error; a null item disables the timer instead.
      If Not m_VolatileData.Branches(0)(0) Is Nothing Then
        Interval = m_VolatileData.Branches(0)(0).Value
      Else
        Enabled = False
      End If
    End Sub

#Region " Target Management "
    Public Sub AddTarget(ByVal target_object As IEH_DefinitionObject)
      AddTarget(target_object.InstanceGuid)
    End Sub
    Public Sub AddTarget(ByVal target_object_id As Guid)
      ' Adding an id that is already present is a no-op, so the list never holds duplicates.
      If m_target_ids.Contains(target_object_id) Then Return
      m_target_ids.Add(target_object_id)
    End Sub

    Public Sub RemoveTarget(ByVal target_object As IEH_DefinitionObject)
      RemoveTarget(target_object.InstanceGuid)
    End Sub
    Public Sub RemoveTarget(ByVal target_object_id As Guid)
      ' Removing an id that is not present is a no-op.
      If Not m_target_ids.Contains(target_object_id) Then Return
      m_target_ids.Remove(target_object_id)
    End Sub

    Public ReadOnly Property TargetCount() As Integer
      Get
        Return m_target_ids.Count
      End Get
    End Property
    ''' <summary>
    ''' Drops empty GUIDs and ids that no longer resolve in the owning definition; without a
    ''' definition the list is left untouched.
    ''' </summary>
    Public Sub CleanTargetList()
      Dim definition As EH_Definition = OnPingDefinition()
      If definition Is Nothing Then Return

      ' Walking from the end keeps RemoveAt from shifting entries that have not been visited yet.
      For i As Integer = m_target_ids.Count - 1 To 0 Step -1
        If m_target_ids(i) = Guid.Empty Then
          m_target_ids.RemoveAt(i)
        Else
          Dim target As IEH_DefinitionObject = Me.Target(i)
          If target Is Nothing Then
            m_target_ids.RemoveAt(i)
          End If
        End If
      Next

    End Sub

    Public ReadOnly Property TargetID(ByVal index As Integer) As Guid
      Get
        Return m_target_ids(index)
      End Get
    End Property

    ''' <summary>
    ''' Resolved freshly on every call, giving Nothing when there is no owning definition or no
    ''' object with that id.
    ''' </summary>
    Public ReadOnly Property Target(ByVal index As Integer) As IEH_DefinitionObject
      Get
        Dim definition As EH_Definition = OnPingDefinition()
        If definition Is Nothing Then Return Nothing
        Return definition.FindObject(m_target_ids(index), True)
      End Get
    End Property

    ''' <summary>
    ''' Each resolvable target is expired with False; ids that do not resolve are skipped but stay
    ''' in the list.
    ''' </summary>
    Public Sub ExpireTargets()
      For i As Integer = 0 To TargetCount - 1
        Dim target As IEH_DefinitionObject = Me.Target(i)
        If Not target Is Nothing Then
          target.ExpireSolution(False)
        End If
      Next
    End Sub
#End Region

#Region " UI Building "
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
      ' A double click toggles the timer, deselects it and expires this object's own solution so
      ' the canvas reflects the new state.
      Enabled = Not Enabled
      Attributes.Selected = False
      ExpireSolution(True)

      Return EH_ObjectResponse.HandledButNoCaptureRequired
    End Function

    Public Overrides Function RespondToMouseDown(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
      ' Only a left press on the arrow area starts target dragging; any other press is left to
      ' other handlers.
      If e.Button <> Windows.Forms.MouseButtons.Left Then Return EH_ObjectResponse.Ignore

      Dim timer_attr As EH_TimerAttributes = CType(Attributes, EH_TimerAttributes)

      ' The timer is selected and a new drag interaction is installed on the canvas, which then
      ' receives the mouse move and mouse up events.
      If timer_attr.IsArrowPoint(e.CanvasLocation) Then
        Attributes.Selected = True
        Dim target_interaction As New EH_TimerTargetInteraction(Me, sender, e)
        sender.ActiveInteraction = target_interaction
        Return EH_ObjectResponse.HandledButNoCaptureRequired
      End If

      Return EH_ObjectResponse.Ignore
    End Function
    Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
      Menu_AppendDisconnectAll(iMenu)
      Menu_AppendDisconnectIndividual(iMenu)
      Menu_AppendSeparator(iMenu)
      Menu_AppendGenericMenuItem(iMenu, "Enabled", AddressOf Menu_Enabled_Clicked, Nothing, Nothing, True, Me.Enabled)

      ' Each preset stores its millisecond value in the menu item's tag, which
      ' Menu_IntervalPreset_Clicked reads back; the text item below shows and edits the current
      ' interval.
      Dim mnuInterval_Preset As ToolStripMenuItem = Menu_AppendGenericMenuItem(iMenu, "Interval", Nothing, Nothing, Nothing, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "100 ms", AddressOf Menu_IntervalPreset_Clicked, Nothing, 100, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "200 ms", AddressOf Menu_IntervalPreset_Clicked, Nothing, 200, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "500 ms", AddressOf Menu_IntervalPreset_Clicked, Nothing, 500, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "1 second", AddressOf Menu_IntervalPreset_Clicked, Nothing, 1000, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "2 seconds", AddressOf Menu_IntervalPreset_Clicked, Nothing, 2000, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "5 seconds", AddressOf Menu_IntervalPreset_Clicked, Nothing, 5000, True, False)
      Menu_AppendGenericMenuItem(mnuInterval_Preset.DropDown, "10 seconds", AddressOf Menu_IntervalPreset_Clicked, Nothing, 10000, True, False)
      Menu_AppendGenericTextItem(mnuInterval_Preset.DropDown, Interval.ToString(), AddressOf Menu_Interval_KeyDown, Nothing, True, -1, True)

      Menu_AppendGenericMenuItem(iMenu, "Draw wires", AddressOf Menu_DrawWires_Clicked, My.Resources.View_SpecialWires, Nothing, True, DrawWires)

    End Sub

    Private Sub Menu_Enabled_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Enabled = Not Enabled
      Me.ExpireSolution(True)
    End Sub
    Private Sub Menu_IntervalPreset_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Dim mnu As ToolStripMenuItem = sender
      ' The tag holds the preset integer, and assigning it goes through the Interval setter, so
      ' the running timer is rescheduled at once.
      Interval = mnu.Tag
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_Interval_KeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter, Keys.Return
          Dim new_interval As Integer = Interval
          ' new_interval starts as the current interval; when the text does not convert, Interval
          ' is not assigned, so the value stays unchanged.
          If EH_Convert.ToInt32(sender.Text, new_interval, EH_Conversion.Both) Then
            Interval = new_interval
            EH_InstanceServer.RegenCanvas()
          End If
        Case Keys.Escape, Keys.Cancel
          'Do nothing.

      End Select
    End Sub
    Private Sub Menu_DrawWires_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
      DrawWires = Not DrawWires
      EH_InstanceServer.RegenCanvas()
    End Sub

#End Region

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New Grasshopper.GUI.HTML.EH_HtmlFormatter
      html.Title = "Timer Object"
      html.ContactURI = "support@contact.example"
      html.Description = _
        "Timers are object which fire update events at specified intervals. This process is reasonably " & _
        "dangerous since updates might occur when you do not expect them, so please be careful when using " & _
        "them, and only use a timer when you have no other option. <BR><BR>" & ASSERT_Util.lf & _
        "By default a new timer is not enabled. You can enable it by double clicking on the object or via " & _
        "the context menu. However, enabling a timer is no guarantee that it will fire update events. <BR><BR> " & ASSERT_Util.lf & _
        "First, there is a global Timer Abort which has the power to disable all timers in Grasshopper. " & _
        "Whenever a timer is enabled for the first time, the Global Abort will appear in the Windows " & _
        "notification bar. When the icon is green, it means the Global Abort is off and timers are allowed " & _
        "to fire events. When the icon is red, all timers are blocked. Blocked timers are displayed with a " & _
        "red icon instead of the timer icon on the canvas. Double clicking on the notification icon on the " & _
        "windows taskbar will toggle the Global Abort state. <BR><BR>" & ASSERT_Util.lf & _
        "Secondly, timers only fire events when they can make a difference. Before a timer will tell " & _
        "Grasshopper to recompute the solution it will erase certain objects. These are called the target " & _
        "of the timer object. You can add a target to a timer by click+dragging from the arrow area to the " & _
        "right of the timer. Drag the wire onto another object, and it will be added to the target list. You " & _
        "can remove objects from the target list by tracing over an existing target wire while holding the " & _
        "Control key."
      html.AddRemark( _
        "Timer intervals are specified in milliseconds. It is at present not possible to specify an interval " & _
        "shorter than 50 milliseconds.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark( _
        "Timers accept an interval override as input, but you are only allowed to supply a single interval " & _
         "number.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, so it only does cheap checks and hands the real work to the
    ''' editor's UI thread. BeginInvoke does not wait for it to finish.
    ''' </summary>
    Private Sub TimerCallback(ByVal state As Object)
      If GlobalAbort Then Return
      If m_target_ids Is Nothing Then Return
      If m_target_ids.Count = 0 Then Return

      Dim editor As EH_DefinitionEditor = EH_InstanceServer.ActiveWindow
      ' BeginInvoke needs a live window handle, so ticks are skipped while the editor is missing,
      ' disposed, without a handle or hidden.
      If editor Is Nothing OrElse _
         editor.IsDisposed OrElse _
         editor.IsHandleCreated = False OrElse _
         editor.Visible = False _
      Then
        Return
      End If

      editor.BeginInvoke(New TimerDelegate(AddressOf TimerCallback))
    End Sub

    ''' <summary>
    ''' Signature of the parameterless TimerCallback overload, which BeginInvoke runs on the UI
    ''' thread.
    ''' </summary>
    Delegate Sub TimerDelegate()

    ''' <summary>
    ''' Acts only when this object's definition is the active one and is not currently solving; a
    ''' skipped tick leaves the timer running on its schedule.
    ''' </summary>
    Private Sub TimerCallback()
      Dim definition As EH_Definition = OnPingDefinition()
      If definition Is Nothing Then Return
      If EH_InstanceServer.ActiveDefinition IsNot definition Then Return
      If definition.SolutionState = EH_ProcessStep.Process Then Return

      ' Stopping before solving means ticks cannot pile up during a long solution. Restarting
      ' afterwards measures the next tick from the end of the solve, e.g. with 500 ms and an 800
      ' ms solve, the next tick comes about 500 ms after the solve ends.
      m_timer.Change(m_infinite, m_infinite)

      Dim editor As EH_DefinitionEditor = EH_InstanceServer.ActiveWindow
      If editor IsNot Nothing Then
        editor.SetStatusBarEvent(New EH_RuntimeMessage( _
          String.Format("Timer event: {0}", DateTime.Now.ToLongTimeString), _
          EH_RuntimeMessageType.Info, _
          "Timer"))
      End If

      ExpireTargets()
      definition.NewSolution(False)

      ' Restarts only if still enabled, so a timer disabled from within the solution stays
      ' stopped.
      If m_enabled Then
        m_timer.Change(m_interval, m_interval)
      End If
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

      writer.SetBoolean("TimerEnabled", Enabled)
      writer.SetBoolean("TimerWires", DrawWires)
      writer.SetInt32("TimerInterval", Interval)

      ' The count is written first so Read knows how many indexed Target entries to read back.
      writer.SetInt32("TargetCount", m_target_ids.Count)
      For i As Integer = 0 To m_target_ids.Count - 1
        writer.SetGuid("Target", i, m_target_ids(i))
      Next

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Targets are cleared before reading so the restored list replaces the current one instead
      ' of merging with it.
      m_target_ids.Clear()

      ' Forcing Enabled to False and stopping the timer means setting the stored Enabled value
      ' afterwards runs the setter's branch, restarting with the interval already read and showing
      ' the tray icon when the value is True.
      Enabled = False
      m_timer.Change(m_infinite, m_infinite)
      DrawWires = reader.GetBoolean("TimerWires")
      Interval = reader.GetInt32("TimerInterval")
      Enabled = reader.GetBoolean("TimerEnabled")

      Dim targets As Integer = reader.GetInt32("TargetCount")
      For i As Integer = 0 To targets - 1
        AddTarget(reader.GetGuid("Target", i))
      Next

      Return MyBase.Read(reader)
    End Function
  End Class

End Namespace
