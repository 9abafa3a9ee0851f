' A movable popup form that shows HTML help for document objects. Every popup adds itself to a
' shared list when it loads and removes itself when it closes, so CloseAllPopupDialogs can close
' whatever is still open. The user drags the form by its bar label: mouse-down stores the cursor
' and form positions, mouse-move offsets the form by the cursor's travel, and mouse-up ends the
' drag. The embedded browser is only created on first access to BrowserControl. LoadObject uses an
' object's help source either as inline HTML or, when it starts with "GOTO:", as an address to
' navigate to.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel.Design
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.HTML
Public Class GH_HtmlHelpPopup
  Inherits Form

#Region " Fields "

  ''' <summary>
  ''' Only a left-button press on the bar sets this; any other button ends the drag.
  ''' </summary>
  Protected m_Dragging As Boolean = False
  Protected m_DragStart As Point
  Protected m_FormStart As Point

#End Region

#Region " Constructor "

  Public Sub New()
    InitializeComponent()
  End Sub

#End Region

#Region " Form Event Handlers "

  Private Sub GH_HtmlHelpPopup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Register(Me)
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  Private Sub GH_HTMLHelpPopup_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    ' Clearing the field after disposal makes any later access to BrowserControl build a new
    ' browser rather than return the disposed one.
    Me.BrowserControl.Dispose()
    Me.m_runtime_webbrowser = Nothing
    UnRegister(Me)
  End Sub

  Private Sub lblClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblClose.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Hide()
    Me.Close()
  End Sub

  Private Sub lblBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseDown
    Select Case e.Button
      Case MouseButtons.Left
        m_Dragging = True
        ' Both points are in screen coordinates, so the offset stays correct even though the label
        ' moves with the form.
        m_DragStart = Cursor.Position
        m_FormStart = Location
    Case Else
      m_Dragging = False
    End Select
  End Sub

  Private Sub lblBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseMove
    If (m_Dragging = True) Then
      Select Case e.Button
        Case MouseButtons.Left
          Dim dx As Integer, dy As Integer
          Dim pt_cur As Point = Cursor.Position
          ' Example: press at (100,100) with the form at (50,40), then move to (130,90); dx=30,
          ' dy=-10, so the form moves to (80,30).
          dx = (pt_cur.X - m_DragStart.X)
          dy = (pt_cur.Y - m_DragStart.Y)
          Me.Location = New Point(m_FormStart.X + dx, m_FormStart.Y + dy)
        Case Else
          m_Dragging = False
      End Select
    End If
  End Sub

  Private Sub lblBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseUp
    m_Dragging = False
  End Sub

#End Region

#Region " Properties "

  Public Sub SetLocation(ByVal pt As System.Drawing.Point)
    GH_WindowsFormUtil.CenterFormOnCursor(Me, True)
  End Sub

#End Region

#Region " Code for form registry and cleanup "
  Protected Shared Sub Register(ByVal nForm As GH_HtmlHelpPopup)
    m_help_forms.Add(nForm)
  End Sub
  Protected Shared Sub UnRegister(ByVal nForm As GH_HtmlHelpPopup)
    m_help_forms.Remove(nForm)
  End Sub

  Protected Shared m_help_forms As New List(Of GH_HtmlHelpPopup)
  ''' <summary>
  ''' Returns the shared list itself, so changes made by callers also change the registry.
  ''' </summary>
  Public Shared ReadOnly Property RegisteredForms() As List(Of GH_HtmlHelpPopup)
    Get
      Return m_help_forms
    End Get
  End Property

  Public Shared Sub CloseAllPopupDialogs()
    ' Closing a popup raises FormClosed, which calls UnRegister; enumerating a copy keeps the
    ' shared list from changing during the loop.
    Dim forms As New List(Of GH_HtmlHelpPopup)
    forms.AddRange(m_help_forms)
    For Each popup As GH_HtmlHelpPopup In forms
      If Not popup Is Nothing AndAlso Not popup.IsDisposed Then
        popup.Hide()
        popup.Close()
      End If
    Next
    ' Clears any entries that were skipped above because they were null or already disposed.
    m_help_forms.Clear()
    forms.Clear()
  End Sub
#End Region

#Region " Browser Control Access "

  Private m_runtime_webbrowser As WebBrowser
  Public ReadOnly Property BrowserControl() As WebBrowser
    Get
      If (m_runtime_webbrowser IsNot Nothing) Then
        Return m_runtime_webbrowser
      End If

      m_runtime_webbrowser = New WebBrowser()
      m_runtime_webbrowser.Dock = DockStyle.Fill
      m_runtime_webbrowser.AllowWebBrowserDrop = False
      pnlContent.Controls.Add(m_runtime_webbrowser)
      ' Index 0 puts the browser at the front of the z-order, so with Fill docking it takes the
      ' space left by other docked children.
      pnlContent.Controls.SetChildIndex(m_runtime_webbrowser, 0)
      Return m_runtime_webbrowser
    End Get
  End Property

  Public Function LoadObject(ByVal obj As GH_DocumentObject) As Boolean
    Dim syntax As String = obj.HtmlHelp_Source()
    ' A null or empty source shows a message and returns False without creating the browser.
    If (syntax Is Nothing OrElse syntax.Length = 0) Then
      MsgBox("We're sorry. Help is not yet available for this object", MsgBoxStyle.Information, "Help: " + obj.Name)
      Return False
    End If

    Const sGoto = "GOTO:"
    ' The prefix check ignores case, but the substring comes from the original text, so the
    ' address keeps its own casing.
    If syntax.ToUpperInvariant.StartsWith(sGoto) Then
      syntax = syntax.Substring(sGoto.Length)
      LoadRemoteHTML(syntax)
    Else
      LoadHTML(syntax)
    End If

    Return True
  End Function

  Public Sub LoadHTML(ByVal syntax As String)
    BrowserControl.DocumentText = syntax
  End Sub
  Public Sub LoadHTML(ByVal syntax As GH_HtmlFormatter)
    BrowserControl.DocumentText = syntax.HtmlFormat()
  End Sub
  Public Sub LoadRemoteHTML(ByVal uri As String)
    BrowserControl.Navigate(uri)
  End Sub

#End Region

End Class
End Namespace
