' Animates a list of rectangles, each moving from an initial box to a final box, and pushes redraw
' requests to a UI control. Three parallel lists share one index per element: start boxes, target
' boxes, and a GH_Motion that is Nothing while the element is at rest. Starting any motion creates
' a System.Timers.Timer whose ticks arrive off the UI thread. Each tick marshals the update
' delegate through Control.Invoke, and the tick that finds no motion left stops and drops the
' timer, then raises the completion delegate. SetOwner must be called before any callback can
' fire.
Option Explicit On
Option Strict On


Imports System
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Grasshopper.GUI.Stacks
  Public Class GH_Stack
    Private m_thread_owner As Control
    Private m_thread_update As GH_StackEventDelegate = Nothing
    Private m_thread_complete As GH_StackEventDelegate = Nothing

    Private m_interpolation As GH_Interpolation = GH_Interpolation.cubic
    ''' <summary>
    ''' m_duration is the default motion length and m_interval is the timer tick period, both in
    ''' milliseconds.
    ''' </summary>
    Private m_duration As Integer = 200
    Private m_interval As Integer = 20

#Region " internals "

    ''' <summary>
    ''' All three lists always have equal length: every add, insert and remove touches each of them,
    ''' and Count reads only the first.
    ''' </summary>
    Private m_stack_0 As New List(Of Rectangle)
    Private m_stack_1 As New List(Of Rectangle)
    Private m_motion As New List(Of GH_Motion)
    Private m_timer As System.Timers.Timer
    Private ReadOnly m_timer_lock As New Object()

#End Region

    Public Sub New()
      Me.New(20)
    End Sub

    Public Sub New(ByVal update_interval As Integer)
      Me.New(update_interval, 200)
    End Sub

    Public Sub New(ByVal update_interval As Integer, ByVal animation_length As Integer)
      Me.New(update_interval, animation_length, GH_Interpolation.cubic)
    End Sub

    Public Sub New(ByVal update_interval As Integer, ByVal animation_length As Integer, ByVal animation_interpolation As GH_Interpolation)
      m_interval = update_interval
      m_duration = animation_length
      m_interpolation = animation_interpolation
    End Sub

    Public Delegate Sub GH_StackEventDelegate(ByVal sender As GH_Stack)
    ''' <summary>
    ''' This overload sets no completion delegate, and it leaves any earlier one in place.
    ''' </summary>
    Public Sub SetOwner(ByVal ui_thread_owner As Control, ByVal ui_thread_update As GH_StackEventDelegate)
      m_thread_update = ui_thread_update
      m_thread_owner = ui_thread_owner
    End Sub
    Public Sub SetOwner(ByVal ui_thread_owner As Control, ByVal ui_thread_update As GH_StackEventDelegate, ByVal ui_thread_complete As GH_StackEventDelegate)
      m_thread_update = ui_thread_update
      m_thread_owner = ui_thread_owner
      m_thread_complete = ui_thread_complete
    End Sub

    Public Sub Destroy()
      DestroyTimer()
      m_stack_0.Clear()
      m_stack_1.Clear()
      m_motion.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
      Get
        Return m_stack_0.Count
      End Get
    End Property
    ''' <summary>
    ''' True while any element still has a live motion; Nothing entries count as at rest.
    ''' </summary>
    Public ReadOnly Property InMotion() As Boolean
      Get
        For i As Integer = 0 To m_motion.Count - 1
          If m_motion(i) IsNot Nothing Then
            If m_motion(i).InMotion = True Then Return True
          End If
        Next i
        Return False
      End Get
    End Property
    Public ReadOnly Property InMotion(ByVal index As Integer) As Boolean
      Get
        If m_motion(index) Is Nothing Then Return False
        Return m_motion(index).InMotion
      End Get
    End Property

    Public Property UpdateInterval() As Integer
      Get
        Return m_interval
      End Get
      Set(ByVal value As Integer)
        ' Values below 5 throw. A new value is applied at once to a running timer.
        If value < 5 Then Throw New InvalidConstraintException("Update interval must be equal to or higher than 5 frames/second.")
        m_interval = value
        If m_timer IsNot Nothing Then
          m_timer.Interval = m_interval
        End If
      End Set
    End Property
    Public Property Duration() As Integer
      Get
        Return m_duration
      End Get
      Set(ByVal value As Integer)
        ' Only motions created after the change use the new length.
        m_duration = value
      End Set
    End Property
    ''' <summary>
    ''' SetNewTarget copies this value into each motion it starts.
    ''' </summary>
    Public Property Interpolation() As GH_Interpolation
      Get
        Return m_interpolation
      End Get
      Set(ByVal value As GH_Interpolation)
        m_interpolation = value
      End Set
    End Property

#Region " Editable interface "

    ''' <summary>
    ''' Adds a static element: start and target coincide, and no motion or timer is created.
    ''' </summary>
    Public Sub AddElement(ByVal rec As Rectangle)
      m_stack_0.Add(rec)
      m_stack_1.Add(rec)
      m_motion.Add(Nothing)
      OnUpdateRequired()
    End Sub
    Public Sub AddElement(ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle)
      AddElement(rec_0, rec_1, m_duration)
    End Sub
    Public Sub AddElement(ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle, ByVal duration_override As Integer)
      ' Equal boxes fall back to the static overload, so no zero-length motion or timer is
      ' started.
      If rec_0 = rec_1 Then
        AddElement(rec_0)
      Else
        m_stack_0.Add(rec_0)
        m_stack_1.Add(rec_1)
        m_motion.Add(New GH_Motion(rec_0, rec_1, duration_override))
        OnUpdateRequired()
        EnsureTimer()
      End If
    End Sub

    Public Sub InsertElement(ByVal index As Integer, ByVal rec As Rectangle)
      m_stack_0.Insert(index, rec)
      m_stack_1.Insert(index, rec)
      m_motion.Insert(index, Nothing)
      OnUpdateRequired()
    End Sub
    Public Sub InsertElement(ByVal index As Integer, ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle)
      InsertElement(index, rec_0, rec_1, m_duration)
    End Sub
    Public Sub InsertElement(ByVal index As Integer, ByVal rec_0 As Rectangle, ByVal rec_1 As Rectangle, ByVal duration_override As Integer)
      If rec_0 = rec_1 Then
        InsertElement(index, rec_0)
      Else
        m_stack_0.Insert(index, rec_0)
        m_stack_1.Insert(index, rec_1)
        m_motion.Insert(index, New GH_Motion(rec_0, rec_1, duration_override))
        OnUpdateRequired()
        EnsureTimer()
      End If
    End Sub

    Public Sub RemoveElement(ByVal index As Integer)
      m_stack_0.RemoveAt(index)
      m_stack_1.RemoveAt(index)
      m_motion.RemoveAt(index)
      OnUpdateRequired()
    End Sub
    ''' <summary>
    ''' Unlike Destroy, this raises no update and leaves a running timer alone. That timer stops on
    ''' its next tick because no motion remains.
    ''' </summary>
    Public Sub Clear()
      m_stack_0.Clear()
      m_stack_1.Clear()
      m_motion.Clear()
    End Sub

#End Region

    Public ReadOnly Property Element_Initial(ByVal index As Integer) As Rectangle
      Get
        Return m_stack_0(index)
      End Get
    End Property
    Public ReadOnly Property Element_Final(ByVal index As Integer) As Rectangle
      Get
        Return m_stack_1(index)
      End Get
    End Property
    Public ReadOnly Property Element_Intermediate(ByVal index As Integer) As Rectangle
      Get
        ' An element at rest is drawn at its target box.
        If m_motion(index) Is Nothing Then Return m_stack_1(index)
        Return m_motion(index).CurrentBox
      End Get
    End Property
    Public Sub SetNewTarget(ByVal index As Integer, ByVal element As Rectangle)
      SetNewTarget(index, element, True)
    End Sub
    Public Sub SetNewTarget(ByVal index As Integer, ByVal element As Rectangle, ByVal bAnimate As Boolean)
      ' Retargeting to the box already targeted is ignored, so repeated calls do not restart the
      ' animation.
      If m_stack_1(index) <> element Then
        If bAnimate Then
          ' The new motion starts from where the element currently is, so a retarget mid-flight
          ' continues without a jump. For example, halfway through a cubic move from Y 0 to Y 100,
          ' the start becomes Y 50, and the element then heads to the new target.
          m_stack_0(index) = Element_Intermediate(index)
          m_stack_1(index) = element

          m_motion(index) = New GH_Motion(Me.m_stack_0(index), m_stack_1(index), m_duration)
          m_motion(index).Interpolation = Me.Interpolation
          ' No update is raised here; the first timer tick, one interval later, delivers it.
          EnsureTimer()
        Else
          m_stack_0(index) = element
          m_stack_1(index) = element
          m_motion(index) = Nothing
          OnUpdateRequired()
        End If
      End If
    End Sub
    Public Sub ResizeContainer(ByVal region As Rectangle, ByVal fit_horizontal As Boolean, ByVal fit_vertical As Boolean)
      For i As Integer = 0 To m_stack_0.Count - 1
        Dim rec0 As Rectangle
        Dim rec1 As Rectangle
        rec0 = Me.m_stack_0(i)
        rec1 = Me.m_stack_1(i)
        If fit_horizontal Then
          rec0.X = region.X : rec0.Width = region.Width
          rec1.X = region.X : rec1.Width = region.Width
        End If
        If fit_vertical Then
          rec0.Y = region.Y : rec0.Height = region.Height
          rec1.Y = region.Y : rec1.Height = region.Height
        End If
        Me.m_stack_0(i) = rec0
        Me.m_stack_1(i) = rec1

        ' Running motions get the same fit, so the animated box agrees with the adjusted end
        ' boxes.
        If Me.m_motion(i) IsNot Nothing Then
          Me.m_motion(i).ResizeContainer(region, fit_horizontal, fit_vertical)
        End If
      Next i

      OnUpdateRequired()
    End Sub

    Private Sub OnUpdateRequired()
      If m_thread_owner Is Nothing Then Return
      If m_thread_update Is Nothing Then Return

      ' Control.Invoke blocks until the delegate has run on the control's thread. From the timer
      ' thread this serialises updates; from the UI thread the delegate runs directly.
      m_thread_owner.Invoke(m_thread_update, New Object() {Me})
    End Sub
    Private Sub OnLayoutComplete()
      If m_thread_owner Is Nothing Then Return
      If m_thread_complete Is Nothing Then Return

      m_thread_owner.Invoke(m_thread_complete, New Object() {Me})
    End Sub

    Private Sub CleanMotionList()
      For i As Integer = 0 To m_motion.Count - 1
        If m_motion(i) IsNot Nothing Then
          If Not m_motion(i).InMotion Then
            m_motion(i) = Nothing
          End If
        End If
      Next i
    End Sub

    Private Sub Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
      Dim finished As Boolean
      ' The lock makes the motion check and the timer teardown one step with respect to
      ' EnsureTimer. A motion started in between therefore waits and then gets a fresh timer.
      SyncLock m_timer_lock
        finished = Not Me.InMotion
        ' DestroyTimer takes the same lock again, and Monitor locks are reentrant, so this does
        ' not deadlock.
        If finished Then DestroyTimer()
      End SyncLock
      If finished Then
        ' The last tick sends a final update, so elements are drawn at their targets before the
        ' completion delegate runs.
        OnUpdateRequired()
        OnLayoutComplete()
      Else
        OnUpdateRequired()
      End If
    End Sub

    Private Sub EnsureTimer()
      SyncLock m_timer_lock
        ' At most one timer exists; further motions ride on the one already ticking.
        If m_timer Is Nothing Then
          m_timer = New System.Timers.Timer(m_interval)
          AddHandler m_timer.Elapsed, AddressOf Timer_Elapsed

          m_timer.Start()
        End If
      End SyncLock
    End Sub
    Private Sub DestroyTimer()
      SyncLock m_timer_lock
        If m_timer IsNot Nothing Then
          ' The timer is stopped, unhooked and dropped so that the next EnsureTimer builds a fresh
          ' one.
          m_timer.Stop()

          RemoveHandler m_timer.Elapsed, AddressOf Timer_Elapsed

          m_timer = Nothing
        End If
      End SyncLock
    End Sub
  End Class
End Namespace
