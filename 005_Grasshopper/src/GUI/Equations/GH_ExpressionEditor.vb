Imports System.Windows.Forms
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.GUI
  ''' <summary>
  ''' The expression editor dialog: a text box for the expression, the variables it may use, and
  ''' a Preview button that hands the current text to the owner.
  ''' </summary>
  Public Class GH_ExpressionEditor
    Inherits Form

    ''' <summary>
    ''' Called with the text box contents when Preview is clicked; the owner decides what a preview
    ''' does.
    ''' </summary>
    Public Delegate Sub GH_PreviewExpression(ByVal expression As String)

    ''' <summary>
    ''' Keyed by variable name, so the list shows variables in key order.
    ''' </summary>
    Private ReadOnly m_variables As New SortedDictionary(Of String, GH_Variant)
    Private ReadOnly txtExpression As New TextBox()
    Private ReadOnly lstVariables As New ListBox()
    Private WithEvents btnPreview As New Button()
    Private ReadOnly btnOK As New Button()
    Private ReadOnly btnCancel As New Button()

    Public Sub New()
      Text = "Expression Editor"
      Size = New Drawing.Size(480, 300)
      txtExpression.Dock = DockStyle.Top
      lstVariables.Dock = DockStyle.Fill
      Dim buttons As New FlowLayoutPanel()
      buttons.Dock = DockStyle.Bottom
      ' Right-to-left flow places Cancel at the right edge, then OK, then Preview.
      buttons.FlowDirection = FlowDirection.RightToLeft
      buttons.Height = 32
      btnOK.Text = "OK" : btnOK.DialogResult = DialogResult.OK
      btnCancel.Text = "Cancel" : btnCancel.DialogResult = DialogResult.Cancel
      btnPreview.Text = "Preview"
      buttons.Controls.AddRange(New Control() {btnCancel, btnOK, btnPreview})
      ' The Fill list is added before the Top and Bottom controls so it gets only the space they
      ' leave.
      Controls.Add(lstVariables)
      Controls.Add(txtExpression)
      Controls.Add(buttons)
      ' Enter clicks OK and Escape clicks Cancel; their DialogResult values close a modal dialog.
      AcceptButton = btnOK
      CancelButton = btnCancel
    End Sub

    Public Property PreviewDelegate As GH_PreviewExpression

    Public ReadOnly Property Variables As SortedDictionary(Of String, GH_Variant)
      Get
        Return m_variables
      End Get
    End Property

    Public Property Expression As String
      Get
        Return txtExpression.Text
      End Get
      Set(ByVal value As String)
        txtExpression.Text = value
      End Set
    End Property

    ''' <summary>
    ''' The list is rebuilt on every showing, so variables changed while the dialog is open only
    ''' appear the next time it is shown.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
      lstVariables.Items.Clear()
      For Each pair As KeyValuePair(Of String, GH_Variant) In m_variables
        lstVariables.Items.Add(String.Format("{0} = {1}", pair.Key, pair.Value))
      Next
      MyBase.OnShown(e)
    End Sub

    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPreview.Click
      ' Without a delegate, Preview does nothing; the raw text is passed on unchecked.
      If PreviewDelegate IsNot Nothing Then PreviewDelegate.Invoke(Expression)
    End Sub
  End Class
End Namespace
