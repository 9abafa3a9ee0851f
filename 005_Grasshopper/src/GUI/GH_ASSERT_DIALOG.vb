' A message dialog that shows a text message, a stack listing filled one row per AddFrame call,
' and the version string. A checkbox labelled for ignoring is shown only when a non-empty GUID is
' assigned, and the message panel height follows the measured text on load and on every resize.
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel

Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI
Public Class GH_ASSERT_DIALOG

  ''' <summary>
  ''' Guid.Empty means no ignore checkbox is offered.
  ''' </summary>
  Dim _id As Guid = Guid.Empty

#Region " Event Handlers "
  Private Sub GH_ASSERT_DIALOG_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

    Me.lstStack.BackColor = GH_GraphicsUtil.OffsetColour(SystemColors.Control, 30)
    Call AdjustMessageLabel()

    Me.lblVersion.Text = Versioning.VersionString

  End Sub
  Private Sub GH_ASSERT_DIALOG_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    ' Escape cancels the dialog.
    If (e.KeyCode = Keys.Escape) Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
  End Sub
#End Region

#Region " Properties "
  Public Property Message() As String
    Get
      Return Me.lblMessage.Text
    End Get
    Set(ByVal value As String)
      Me.lblMessage.Text = value
    End Set
  End Property

  Public Property GUID As System.Guid
    Get
      Return _id
    End Get
    Set(ByVal value As System.Guid)
      _id = value
      If (_id = Guid.Empty) Then
        chkIgnore.Visible = False
      Else
        chkIgnore.Visible = True
      End If
    End Set
  End Property
#End Region

#Region " Public Methods "
  Public Sub AddFrame(ByVal method As String, ByVal type As String, ByVal file As String, ByVal line As String)

    Dim mthCol As String = String.Format("{0}.{1}()", type, method)
    ' File and line are joined with no separator, so "x.vb" and "12" give "x.vb12".
    Dim filCol As String = String.Format("{0}{1}", file, line)

    Dim lvi As New ListViewItem(New String() {mthCol, filCol})
    Me.lstStack.Items.Add(lvi)

  End Sub
#End Region

#Region " Private Methods "
  Private Sub GH_ASSERT_DIALOG_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
    Call AdjustMessageLabel()
  End Sub
  Private Sub AdjustMessageLabel()

    ' The height is measured with wrapping at the label's width, with a minimum of 50 pixels.
    Dim sz As SizeF = GH_FontServer.MeasureString(Me.lblMessage.Text, Me.lblMessage.Font, Me.lblMessage.Width)
    Dim nh As Integer = Math.Max(Convert.ToInt32(sz.Height), 50)

    If (nh <> Me.lblMessage.Height) Then
      ' The panel changes by the difference, so a label 50 high whose text measures 80 grows the
      ' panel by 30.
      Me.pnlMessage.Height += (nh - Me.lblMessage.Height)
    End If

  End Sub
#End Region

End Class
End Namespace
