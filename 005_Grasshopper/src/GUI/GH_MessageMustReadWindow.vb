' Shows a modal notice whose close button stays disabled until a countdown runs out. On load it
' sets a deadline from Delay, runs the tick handler once at once, then lets the timer repeat it;
' each tick either shows the whole seconds left or stops the timer and enables the button. Escape
' closes the window at any time. Title and Content copy their text straight into the labels.
Imports System
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
Public Class GH_MessageMustReadWindow

#Region " Timer "
  Inherits Form

  Public Sub New()
    InitializeComponent()
  End Sub

  Private m_maxtime As Date
  Private m_delay As Integer = 5

  Private Sub GH_MessageMustReadWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' TimeSpan counts 100-nanosecond ticks, so 10,000,000 ticks is one second; Delay must be set
    ' before the form loads to have any effect.
    m_maxtime = DateTime.Now + New TimeSpan(10000000L * Me.Delay)

    ' Calling the handler directly makes the button show the countdown at once, not only after the
    ' first timer interval.
    Timer_Tick(Timer, New EventArgs)
    Timer.Start()
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer.Tick
    Dim ts As TimeSpan = m_maxtime - DateTime.Now
    If (ts.TotalSeconds > 0.0) Then
      ' Adding 0.5 before rounding pushes partial seconds up, for example 4.2 seconds left gives
      ' 4.7 and shows 5.
      Dim seconds As Integer = Convert.ToInt32(Math.Round(ts.TotalSeconds + 0.5))
      CloseButton.Text = String.Format("{0} seconds", seconds)
      CloseButton.Enabled = False
    Else
      Timer.Stop()

      CloseButton.Text = "Close"
      CloseButton.Enabled = True
    End If
  End Sub

  Public Property Delay() As Integer
    Get
      Return m_delay
    End Get
    Set(ByVal value As Integer)
      ' Clamps to 0 to 60 seconds; with 0 the first tick in Load enables the button at once.
      value = Math.Max(value, 0)
      value = Math.Min(value, 60)
      m_delay = value
    End Set
  End Property

  Private m_title As String
  Private m_content As String

  Public Property Title() As String
    Get
      Return m_title
    End Get
    Set(ByVal value As String)
      m_title = value
      Me.TitleLabel.Text = value
    End Set
  End Property

  Public Property Content() As String
    Get
      Return m_content
    End Get
    Set(ByVal value As String)
      m_content = value
      Me.TextLabel.Text = value
    End Set
  End Property

  Private Sub GH_MessageMustReadWindow_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
    If e.KeyCode = Keys.Escape Then
      Me.Timer.Stop()
      ' Setting DialogResult closes a form shown with ShowDialog, even while the button is still
      ' disabled.
      Me.DialogResult = DialogResult.Cancel
    End If
  End Sub

#End Region

End Class
End Namespace
