Namespace Grasshopper.GUI

  Partial Public NotInheritable Class EH_Tooltip

#Region "members"
    ''' <summary>
    ''' All state is shared: one tooltip form serves every control, and the last call to
    ''' SetToolTipData decides owner, content and position.
    ''' </summary>
    Protected Shared WithEvents m_AltTimer As New Timer()
    Protected Shared m_ToolTipForm As New EH_ToolTipForm()
    Protected Shared m_Owner As Control
    Protected Shared m_pPrev As Point
    Protected Shared m_Tag As Object
#End Region

    Private Sub New() ' do not construct me
    End Sub

#Region "held interface"
    ''' <summary>
    ''' Applies location and visibility to the tooltip form.
    ''' </summary>
    Public Shared Sub Adjust()
      Dim pTip As Point = TooltipCorner()
      ' Location is set only when the corner has moved, so repeated calls with a still mouse do
      ' not keep repositioning the form.
      If (pTip.X <> m_pPrev.X OrElse pTip.Y <> m_pPrev.Y) Then
        m_ToolTipForm.Location = pTip
        m_pPrev = pTip
      End If

      ShowTooltip()
    End Sub

    Public Shared Sub ShowTooltip()
      ' If the form is already visible this returns early, so the Alt timer is not restarted.
      If (m_ToolTipForm.Visible) Then Return ' no need

      m_ToolTipForm.Show()   ' the setdata sets the control's position.
      ' m_Owner must already have been set by SetToolTipData; otherwise there is no control to
      ' hand focus back to.
      m_Owner.Focus()  ' don't let the tooltip steal focus.

      ' check that the user hasn't clicked Alt and just never moved the mouse away.  if so, no tooltip!
      m_AltTimer.Stop() ' inverse tooltip allows visual check.
      ' While enabled, the timer ticks every 20 ms (the interval set in SetToolTipData), and each
      ' tick checks for Alt.
      m_AltTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' when the user hits ALT, get rid of the tooltips.
    ''' </summary>
    Public Shared Sub AltTimerExpired(ByVal sender As Object, ByVal e As EventArgs) Handles m_AltTimer.Tick
      ' The check is for Alt alone. With Ctrl+Alt held, ModifierKeys is not equal to Keys.Alt, so
      ' the tooltip stays up.
      If (Control.ModifierKeys = Keys.Alt) Then
        Clear()
      End If
    End Sub

    ''' <summary>
    ''' Finds the closest corner where the tooltip can fit on the desktop without covering the names (back in the documents.
    ''' 
    ''' NOTE: be aware that this uses screen locations (Cursor.Position)
    ''' </summary>
    ''' <returns></returns>
    Protected Shared Function TooltipCorner() As Point
      Dim desktop As Rectangle = Screen.FromPoint(Cursor.Position).Bounds
      Dim tooltip As Rectangle = m_ToolTipForm.Bounds

      ' The form goes 30 px right of and below the cursor, on the screen that holds the cursor. If
      ' that overflows, it flips 20 px to the left or above. For example, on a screen 1920 px wide
      ' with the cursor at X 1800 and a 350 px form, 2180 is past the edge, so X becomes 1800 -
      ' 370 = 1430.
      tooltip.X = Cursor.Position.X + 30
      If (tooltip.Right > desktop.Right) Then
        tooltip.X = Cursor.Position.X - (20 + tooltip.Width)
      End If

      tooltip.Y = Cursor.Position.Y + 30
      If (tooltip.Bottom > desktop.Bottom) Then
        tooltip.Y = Cursor.Position.Y - (20 + tooltip.Height)
      End If
      Return tooltip.Location
    End Function

    Public Shared Function IsTag(ByVal test As Object) As Boolean
      Return m_Tag Is test
    End Function

    Public Shared Function IsOwner(ByVal test As Control) As Boolean
      Return m_Owner Is test
    End Function

    ''' <summary>
    ''' Used by a given control to set the data to be displayed
    ''' and indicate that it is about to get focus.
    ''' </summary>
    ''' <param name="NewOwner"></param>
    ''' <param name="tHeader"></param>
    ''' <param name="tDescription"></param>
    ''' <param name="tBlock"></param>
    ''' <example>
    ''' Call this on MouseEnter i.e.
    ''' Private Sub branch_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
    '''   EH_Tooltip.SetToolTipData(make a header, a description, and a code block and the restorped icon)
    ''' End Sub
    ''' </example>
    Public Shared Sub SetToolTipData(ByVal NewOwner As Control, Optional ByVal tHeader As String = Nothing, Optional ByVal tDescription As String = Nothing, Optional ByVal tBlock As String = Nothing, Optional ByVal bIcon As Image = Nothing, Optional ByVal bTypeIcon As Image = Nothing)
      ' to make ctrl-alt-tab work.  you can reassign.
      Try
        ' A null owner or a held Alt key clears the tooltip instead of showing it.
        If (NewOwner Is Nothing OrElse Control.ModifierKeys = Keys.Alt) Then
          Clear()
          Return
        End If

        ' ToolTipForm member set
        m_AltTimer.Interval = 20

        m_Owner = NewOwner ' tehn set the tooltip member to the current caller.

        ' set up the content
        m_ToolTipForm.SuspendLayout()

        ' let this one have a NULL text.
        m_ToolTipForm.ToolTipHeader = tHeader
        m_ToolTipForm.ToolTipDescription = tDescription
        m_ToolTipForm.ToolTipBlock = tBlock
        m_ToolTipForm.ToolTipIcon = bIcon

        m_ToolTipForm.ToolTipLayout() ' to test the size.
        m_ToolTipForm.ResumeLayout()
        ' If the sizes have changed then invalidate the local rectangle and the
        ' location will be recalculated to fit.
        m_ToolTipForm.ToolTipLayout()
        m_ToolTipForm.PerformLayout()

        ' TooltipCorner reads the form's Bounds, so placement must follow the layout passes, or a
        ' changed height would use the old size.
        m_pPrev = TooltipCorner()
        m_ToolTipForm.Location = m_pPrev

        ' calculate placement again
        ShowTooltip()
      Catch ex As Exception
        ' Exceptions are reported through ASSERT rather than passed back to the calling mouse
        ' handler.
        ASSERT_Util.ASSERT(New Guid("{402F68BB-3679-478f-847C-F579A1465A7F}"), "Tooltip logic threw an exception: " & ex.Message)
      End Try
    End Sub

    Public Shared Property Tag() As Object
      Get
        Return m_Tag
      End Get
      Set(ByVal value As Object)
        m_Tag = value
      End Set
    End Property
#End Region
  End Class

End Namespace
