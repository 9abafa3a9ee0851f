' Wraps a System.Threading.Timer in a special parameter whose single integer value is the tick
' interval in milliseconds. The Interval and Enabled setters both reschedule the timer at once,
' and while disabled the due time is infinite, so no tick fires. After data collection the first
' collected value is written back into Interval, and a double click flips Enabled and expires the
' solution. A separate target list is pruned by CleanTargetList to objects in the timer's own
' definition.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports System.Threading
Imports System.Drawing
Imports System.ComponentModel


Namespace Grasshopper.Kernel.Special

    Public Class EH_Timer
        Inherits EH_Param(Of Global.Grasshopper.Kernel.Types.EH_Integer)

        Public Sub New()
            MyBase.New(New EH_InstanceDescription("Timer", "Timer", "Provides a mechanism for updating solutions at specified intervals.", "Params", "Special"), False)
            [Optional] = True
            MutableNickName = False
        End Sub

        Public Overrides Function CreateStandAloneAttributes() As Boolean
            ' Attributes must not exist yet; the timer always gets its own EH_TimerAttributes
            ' rather than the default parameter attributes.
            If Not Attributes Is Nothing Then ASSERT(New Guid("{3962B4BF-20F3-493f-B5FE-FBC86A932129}"), "Attribues already exist")

            UpdateAttributes(New EH_TimerAttributes(Me))
            Return True
        End Function

        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
          Get
            Return My.Resources.Default_24x24_BlackIcon
          End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{5A2B0735-BA98-4b7d-A7D3-C1DFC04475AD}")
            End Get
        End Property

        Public Overrides ReadOnly Property ExposeInUI() As Boolean
            Get
                Return False
            End Get
        End Property

#Region "Options"
        Private m_interval As Integer = 1000
        Public Property Interval() As Integer
            Get
                Return m_interval
            End Get
            Set(ByVal value As Integer)
                ' Values below 50 are raised, so setting 20 stores 50 and ticks every 50 ms; the
                ' default of 1000 gives one tick per second.
                value = Math.Max(value, 50)

                m_interval = value
                If (Enabled) Then
                    m_timer.Change(value, value)
                Else
                    ' A due time of -1 keeps the timer stopped while still recording the new
                    ' period.
                    m_timer.Change(m_infinite, value)
                End If
            End Set
        End Property

        Private m_enabled As Boolean = False
        Public Property Enabled() As Boolean
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value

                ' Reads back the field just assigned, so the enabled branch starts ticking after
                ' one full Interval.
                If (Enabled) Then
                    m_timer.Change(Interval, Interval)
                Else
                    m_timer.Change(m_infinite, Interval)
                End If
            End Set
        End Property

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

#End Region

#Region "UI Methods"
        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                Dim state As String = "enabled"
                If (Not Enabled) Then state = "disabled"

                ' With the defaults this yields "Timer (disabled) 1000ms".
                Return String.Format("Timer ({0}) {1}ms", state, Interval)
            End Get
        End Property
#End Region

#Region "Data Methods"
        Protected Overrides Function VolatileDataDescription() As String
            Return Nothing
        End Function
        Protected Overrides Sub CollectVolatileData_Custom()
            ' Discards anything collected and substitutes the current Interval as the only item.
            m_VolatileData.Clear()
            m_VolatileData.Append(New Global.Grasshopper.Kernel.Types.EH_Integer(Interval))
        End Sub
        Protected Overrides Sub OnVolatileDataCollected()
            ' An empty collection falls back to the current Interval, so the read below always
            ' finds an item.
            If (m_VolatileData.IsEmpty) Then
                m_VolatileData.Append(New Global.Grasshopper.Kernel.Types.EH_Integer(Interval))
            ElseIf (m_VolatileData.DataCount <> 1) Then
                AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "Timer object only accepts a single interval number")
            End If

            ' When several values arrive, the error is reported but the first item still becomes
            ' the Interval; a null first item stops the timer instead.
            If (Not (m_VolatileData.Branches(0)(0) Is Nothing)) Then
                Interval = m_VolatileData.Branches(0)(0).Value
            Else
                Enabled = False
            End If
        End Sub
#End Region

#Region "Target List"
        Public Sub AddTarget(ByVal target_object As IEH_DefinitionObject)
            ' Duplicates, as judged by List.Contains, are ignored so each target appears once.
            If (m_targets.Contains(target_object)) Then
                Exit Sub
            End If

            m_targets.Add(target_object)
        End Sub
        Public Sub RemoveTarget(ByVal target_object As IEH_DefinitionObject)
            m_targets.Remove(target_object)
        End Sub
        Public Sub CleanTargetList()
            Dim my_definition As EH_Definition = OnPingDefinition()
            If (my_definition Is Nothing) Then Exit Sub

            ' Walks backwards so RemoveAt does not shift items that are still to be checked.
            For i As Integer = m_targets.Count - 1 To 0 Step -1
                Dim target_definition As EH_Definition = m_targets(i).OnPingDefinition()
                If (target_definition Is Nothing) Then
                    m_targets.RemoveAt(i)
                    Continue For
                End If
                ' Targets are compared with the timer's definition by reference; any target in
                ' another definition is dropped.
                If (Not target_definition Is my_definition) Then
                    m_targets.RemoveAt(i)
                    Continue For
                End If
            Next
        End Sub

        Private m_targets As List(Of IEH_DefinitionObject) = New List(Of IEH_DefinitionObject)
        ''' <summary>
        ''' Returns the live list, so changes made by callers alter the timer's own targets.
        ''' </summary>
        Public ReadOnly Property Targets() As List(Of IEH_DefinitionObject)
            Get
                Return m_targets
            End Get
        End Property
#End Region

#Region "Events"
        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GUI.Canvas.EH_Canvas, ByVal e As GUI.EH_CanvasMouseEvent) As GUI.Canvas.EH_ObjectResponse
            ' Toggling Enabled reschedules or stops the timer before the solution is expired.
            Enabled = Not Enabled
            ExpireSolution(True)
            Return GUI.Canvas.EH_ObjectResponse.HandledButNoCaptureRequired
        End Function
#End Region

#Region "Threading"
        ''' <summary>
        ''' -1 is the infinite due time or period for System.Threading.Timer.
        ''' </summary>
        Private m_infinite As Integer = -1
        ''' <summary>
        ''' Created stopped; the timer only begins ticking once Enabled is set to True.
        ''' </summary>
        Private m_timer As Threading.Timer = New System.Threading.Timer(AddressOf TimerCallback, Nothing, m_infinite, m_infinite)

        Private Sub TimerCallback(ByVal state As Object)
            ' Runs on a thread-pool thread rather than the UI thread and currently only sounds a
            ' beep.
            ASSERT_Util.Beep(500, 50)
        End Sub
#End Region

    End Class

End Namespace
