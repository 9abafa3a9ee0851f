Imports System.Timers

Namespace Grasshopper.GUI

  ''' <summary>
  ''' Special window that shows such error messages that require immediate attention.
  ''' </summary>
  Public Class GH_PingMessageWindow

#Region " Boilerplate "
    ''' <summary>
    ''' MaxValue means the window never expires until Expire is set, since Date.Now can never exceed
    ''' it.
    ''' </summary>
    Private m_datetime As Date = Date.MaxValue

    Public Sub New()
      ' This call is necessary by the designer.
      InitializeComponent()
      ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

    Dim m_timer As Timers.Timer
    Private Sub GH_PingMessageWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
      ' Interval is in milliseconds, so expiry is checked roughly every millisecond.
      m_timer = New Timers.Timer(1.0)
      m_timer.SynchronizingObject = Me
      AddHandler m_timer.Elapsed, AddressOf TimerTick
      m_timer.Start()
    End Sub

    Private Sub TimerTick(sender As Object, e As ElapsedEventArgs)
      If Date.Now > m_datetime Then
        m_timer.Stop()
        ' Setting DialogResult closes the form when it is shown modally.
        Me.DialogResult = Windows.Forms.DialogResult.OK
      End If
    End Sub

    ''' <summary>
    ''' Gets or sets the expiry time of this window. After expiry, the window will close itself.
    ''' </summary>
    Public Property Expire As Date
      Get
        Return m_datetime
      End Get
      Set(value As Date)
        m_datetime = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the message displayed in this window.
    ''' </summary>
    Public Property Message As String
      Get
        Return lblMessage.Text
      End Get
      Set(value As String)
        lblMessage.Text = value
      End Set
    End Property

    Private Sub lblMessage_Click(sender As Object, e As EventArgs) Handles lblMessage.Click
      ' Stop the timer first so a later tick does not set the result again.
      m_timer.Stop()
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub pnlIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles pnlIcon.MouseClick
      m_timer.Stop()
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
  End Class
End Namespace
