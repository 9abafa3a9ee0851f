Imports System.ComponentModel

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Shows tooltips over a target control. When the cursor rests on the target for the delay, the
  ''' PopulateTooltip event asks for the content at that point; a valid content is shown.
  ''' </summary>
  Public Class GH_TooltipComponent
    Inherits Component

    ''' <summary>
    ''' Raised on the target's thread once the cursor has rested; handlers fill in the args and mark
    ''' them valid for a tooltip to appear.
    ''' </summary>
    Public Event PopulateTooltip(ByVal sender As Object, ByVal e As GH_TooltipDisplayEventArgs)

    Private m_target As Control
    Private m_enabled As Boolean = True
    ''' <summary>
    ''' Times the rest period; its DelayExpired result is handed to the target's thread through
    ''' BeginInvoke.
    ''' </summary>
    Private WithEvents m_tracker As New GH_TooltipDelayTracker()
    Private ReadOnly m_tip As New ToolTip()

    ''' <summary>
    ''' The wait passed to the tracker each time the cursor moves.
    ''' </summary>
    Public Property Delay As Integer = 350

    Public Property Tag As Object

    Public Property Enabled As Boolean
      Get
        Return m_enabled
      End Get
      Set(ByVal value As Boolean)
        m_enabled = value
        ' Disabling hides a tooltip that is showing; a pending delay still expires, but
        ' ShowTooltip then returns because m_enabled is false.
        If Not value Then HideTooltip()
      End Set
    End Property

    ''' <summary>The control whose mouse moves start the tooltip delay.</summary>
    Public Property Target As Control
      Get
        Return m_target
      End Get
      Set(ByVal value As Control)
        ' Unhooks the previous target, so a control that is swapped out no longer drives this
        ' component.
        If m_target IsNot Nothing Then
          RemoveHandler m_target.MouseMove, AddressOf TargetMouseMove
          RemoveHandler m_target.MouseLeave, AddressOf TargetMouseLeave
        End If
        m_target = value
        If m_target IsNot Nothing Then
          AddHandler m_target.MouseMove, AddressOf TargetMouseMove
          AddHandler m_target.MouseLeave, AddressOf TargetMouseLeave
        End If
      End Set
    End Property

    Private Sub TargetMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
      If Not m_enabled Then Return
      ' Moves with a button held, as in a drag, neither hide the tooltip nor restart the delay.
      If e.Button <> MouseButtons.None Then Return
      ' A move that leaves the cursor at the tracker's starting point is ignored, so it neither
      ' hides the tooltip nor restarts the timer.
      If m_tracker.TrackFrom = Cursor.Position Then Return
      HideTooltip()
      ' Every real move hides the tooltip and restarts the delay, so a tooltip appears only after
      ' the cursor stays still for Delay.
      m_tracker.Start(Delay)
    End Sub

    Private Sub TargetMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
      m_tracker.Stop()
      HideTooltip()
    End Sub

    Private Sub DelayExpired(ByVal sender As GH_TooltipDelayTracker, ByVal e As GH_TooltipDelayTrackerEventArgs) Handles m_tracker.DelayExpired
      ' The target may be disposed or have no handle by the time the delay runs out, and
      ' BeginInvoke needs a handle.
      If m_target Is Nothing OrElse m_target.IsDisposed OrElse Not m_target.IsHandleCreated Then Return
      ' Runs ShowTooltip on the target's UI thread without waiting for it.
      m_target.BeginInvoke(New Action(Of Point)(AddressOf ShowTooltip), e.CursorAtStart)
    End Sub

    Private Sub ShowTooltip(ByVal cursorAtStart As Point)
      If Not m_enabled OrElse Control.MouseButtons <> MouseButtons.None Then Return
      ' If the cursor has moved since the delay began, nothing is shown; that move has already
      ' restarted the timer.
      If Cursor.Position <> cursorAtStart Then Return
      Dim pt As Point = m_target.PointToClient(cursorAtStart)
      Dim args As New GH_TooltipDisplayEventArgs(m_target, pt)
      RaiseEvent PopulateTooltip(Me, args)
      If Not args.Valid Then Return
      m_tip.ToolTipTitle = If(args.Title, String.Empty)
      Dim text As String = If(args.Text, String.Empty)
      ' The description goes below the text after a blank line; with no text, the shown string
      ' starts with two line breaks.
      If Not String.IsNullOrEmpty(args.Description) Then text &= Environment.NewLine & Environment.NewLine & args.Description
      ' Placed 12 right and 16 down from the cursor, in target client coordinates, so the tooltip
      ' sits clear of the cursor.
      m_tip.Show(text, m_target, pt.X + 12, pt.Y + 16)
    End Sub

    Private Sub HideTooltip()
      If m_target IsNot Nothing AndAlso Not m_target.IsDisposed Then m_tip.Hide(m_target)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        ' Setting Target to Nothing unhooks the mouse handlers before the tracker stops and the
        ' tooltip is disposed.
        Target = Nothing
        m_tracker.Stop()
        m_tip.Dispose()
      End If
      MyBase.Dispose(disposing)
    End Sub
  End Class
End Namespace
