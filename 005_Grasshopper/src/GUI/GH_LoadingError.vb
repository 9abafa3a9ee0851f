Namespace Grasshopper.GUI
  ''' <summary>
  ''' One entry of the loading exception browser: a bold title over the error message. A folded
  ''' entry shows only its title; a click on the title folds or unfolds it. The height follows the
  ''' text, so entries docked to the top stack without overlap.
  ''' </summary>
  Public Class GH_LoadingError
    Inherits UserControl

    Private ReadOnly m_title As New Label()
    Private ReadOnly m_message As New Label()
    Private m_folded As Boolean

    Public Sub New()
      m_message.AutoSize = True
      m_message.Dock = DockStyle.Top
      m_message.Padding = New Padding(12, 2, 2, 6)
      m_title.AutoSize = True
      m_title.Dock = DockStyle.Top
      m_title.Padding = New Padding(2, 4, 2, 0)
      m_title.Font = New Font(Font, FontStyle.Bold)
      m_title.Cursor = Cursors.Hand
      AddHandler m_title.Click, Sub() Folded = Not Folded
      ' The control added last docks first, so the title goes in after the message.
      Controls.Add(m_message)
      Controls.Add(m_title)
      AutoSize = True
      AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Public Property ErrorTitle As String
      Get
        Return m_title.Text
      End Get
      Set(ByVal value As String)
        m_title.Text = value
      End Set
    End Property

    Public Property ErrorMessage As String
      Get
        Return m_message.Text
      End Get
      Set(ByVal value As String)
        m_message.Text = value
      End Set
    End Property

    Public Property Folded As Boolean
      Get
        Return m_folded
      End Get
      Set(ByVal value As Boolean)
        m_folded = value
        m_message.Visible = Not value
      End Set
    End Property

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
      MyBase.OnSizeChanged(e)
      ' Long messages wrap at the width the browser gives this entry.
      m_message.MaximumSize = New Size(Math.Max(Width - m_message.Padding.Horizontal, 1), 0)
      m_title.MaximumSize = New Size(Math.Max(Width - m_title.Padding.Horizontal, 1), 0)
    End Sub
  End Class
End Namespace
