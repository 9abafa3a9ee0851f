' A dialog that reports an assertion: it shows a message, a list of stack frames, and an "ignore"
' checkbox that appears only when a nonempty GUID is set. The caller sets Message and GUID and
' calls AddFrame once per frame. On load and on every resize the message panel is refitted to the
' text. Pressing Escape closes the dialog with Cancel.
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class EH_ASSERT_DIALOG

  ''' <summary>
  ''' Guid.Empty means there is nothing to ignore, so chkIgnore stays hidden.
  ''' </summary>
  Private m_uuid As Guid = Guid.Empty

  Private Sub EH_ASSERT_DIALOG_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    lstStack.BackColor = EH_GraphicsUtil.Colour_Offset(SystemColors.Control, 30)
    AdjustMessageLabel()
  End Sub
  Private Sub EH_ASSERT_DIALOG_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    If (e.KeyCode = Keys.Escape) Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
  End Sub

  Public Property Message() As String
    Get
      Return Me.lblMessage.Text
    End Get
    Set(ByVal value As String)
      Me.lblMessage.Text = value
    End Set
  End Property
  Public Property GUID() As Guid
    Get
      Return m_uuid
    End Get
    Set(ByVal value As Guid)
      m_uuid = value
      If (m_uuid = Guid.Empty) Then
        chkIgnore.Visible = False
      Else
        chkIgnore.Visible = True
      End If
    End Set
  End Property
  ''' <summary>
  ''' Adds one list row per frame. The method column reads "type.method()", so type "A" and method
  ''' "B" give "A.B()". The location column is the file text followed directly by the line text.
  ''' </summary>
  Public Sub AddFrame(ByVal method As String, ByVal type As String, ByVal file As String, ByVal line As String)
    Dim iItem As ListViewItem

    Dim sMethod As String = String.Format("{0}.{1}()", type, method)
    Dim sFile As String = String.Format("{0}{1}", file, line)

    iItem = New ListViewItem(New String() {sMethod, sFile})
    lstStack.Items.Add(iItem)
  End Sub

  Private Sub EH_ASSERT_DIALOG_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    AdjustMessageLabel()
  End Sub

  Protected Sub AdjustMessageLabel()
    ' Measures the message wrapped to the label's width, with a floor of 50. If the measured
    ' height is 80 and the label is 50 tall, the panel grows by 30. If the text needs less room,
    ' the panel shrinks by the difference instead.
    Dim iHeight As Integer = Math.Max(Convert.ToInt32(EH_FontServer.MeasureString(Me.lblMessage.Text, Me.lblMessage.Font, lblMessage.Width).Height), 50)
    If (iHeight = Me.lblMessage.Height) Then Exit Sub
    Me.pnlMessage.Height += (iHeight - Me.lblMessage.Height)
  End Sub
End Class
End Namespace
