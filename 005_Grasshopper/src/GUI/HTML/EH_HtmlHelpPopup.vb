' Shows help HTML in a popup form whose WebBrowser is created on first use. Each form adds itself
' to a shared list when it loads and removes itself when it closes. CloseAllPopupDialogs uses that
' list to close every open popup. Dragging the bar label moves the form. LoadObject either renders
' inline HTML or navigates to an address, depending on a "GOTO:" prefix.
Namespace Grasshopper.GUI.HTML

  Public Class EH_HtmlHelpPopup

    Protected m_Dragging As Boolean = False
    Protected m_DragStart As System.Drawing.Point
    Protected m_FormStart As System.Drawing.Point

    Private m_runtime_webbrowser As System.Windows.Forms.WebBrowser

#Region "Properties"
    ''' <summary>
    ''' This list is shared by all instances and is changed only by Register, UnRegister and
    ''' CloseAllPopupDialogs.
    ''' </summary>
    Protected Shared m_help_forms As New List(Of EH_HtmlHelpPopup)

#End Region

#Region "Form Code"
    Private Sub EH_HtmlHelpPopup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      'Nice TextRenderingDefault
      Register(Me)
      EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    ''' <summary>
    ''' Reading BrowserControl here creates a browser if none existed yet, and that browser is then
    ''' disposed. The field is cleared so that any later access builds a fresh browser.
    ''' </summary>
    Private Sub EH_HTMLHelpPopup_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
      BrowserControl.Dispose()
      m_runtime_webbrowser = Nothing

      UnRegister(Me)
    End Sub

    Private Sub lblClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblClose.Click
      Me.DialogResult = DialogResult.Cancel
      Me.Hide()
      Me.Close()
    End Sub

    ''' <summary>
    ''' Stores the screen cursor position and the form location at the moment of the press. Later
    ''' moves are offsets from these two points, not from the previous move. Example: a press at
    ''' (100,100) with the form at (500,300), then the cursor at (130,90), places the form at
    ''' (530,290).
    ''' </summary>
    Private Sub lblBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseDown
      Select Case e.Button
        Case MouseButtons.Left
          m_Dragging = True
          m_DragStart = Windows.Forms.Cursor.Position
          m_FormStart = Me.Location

        Case Else
          m_Dragging = False
      End Select
    End Sub

    Private Sub lblBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseMove
      If m_Dragging = False Then Exit Sub

      ' Any button other than the left one during a move ends the drag.
      Select Case e.Button
        Case MouseButtons.Left
          Dim pt_current As Drawing.Point = Windows.Forms.Cursor.Position
          Dim shiftX As Integer = pt_current.X - m_DragStart.X
          Dim shiftY As Integer = pt_current.Y - m_DragStart.Y
          Me.Location = New Drawing.Point(m_FormStart.X + shiftX, m_FormStart.Y + shiftY)

        Case Else
          m_Dragging = False
      End Select
    End Sub

    Private Sub lblBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblBar.MouseUp
      m_Dragging = False
    End Sub

    Public Sub SetLocation(ByVal pt As System.Drawing.Point)
      Me.Location = pt
    End Sub
#End Region

#Region "Form Static Methods"

    Protected Shared Sub Register(ByVal nForm As EH_HtmlHelpPopup)
      m_help_forms.Add(nForm)
    End Sub

    Protected Shared Sub UnRegister(ByVal nForm As EH_HtmlHelpPopup)
      m_help_forms.Remove(nForm)
    End Sub

    Public Shared ReadOnly Property RegisteredForms() As List(Of EH_HtmlHelpPopup)
      Get
        Return m_help_forms
      End Get
    End Property

    ''' <summary>
    ''' Iterates over a copy because Close raises FormClosed, and that handler calls UnRegister,
    ''' which removes the form from m_help_forms in the middle of the loop.
    ''' </summary>
    Public Shared Sub CloseAllPopupDialogs()
      Dim Copy As New List(Of EH_HtmlHelpPopup)
      Copy.AddRange(m_help_forms)

      For Each iForm As EH_HtmlHelpPopup In Copy

        If iForm Is Nothing Then Continue For
        If iForm.IsDisposed Then Continue For

        iForm.Hide()
        iForm.Close()
      Next

      m_help_forms.Clear()
      Copy.Clear()
    End Sub
#End Region

#Region "Form Formatting"

    ''' <summary>
    ''' Creates the browser on first access, docks it to fill the panel and sets child index 0 to
    ''' bring it to the front.
    ''' </summary>
    Public ReadOnly Property BrowserControl() As WebBrowser
      Get

        If m_runtime_webbrowser IsNot Nothing Then Return m_runtime_webbrowser


        'Create a new instance of webbrowser
        m_runtime_webbrowser = New System.Windows.Forms.WebBrowser
        m_runtime_webbrowser.Dock = DockStyle.Fill
        m_runtime_webbrowser.AllowWebBrowserDrop = False

        Me.pnlContent.Controls.Add(m_runtime_webbrowser)
        Me.pnlContent.Controls.SetChildIndex(m_runtime_webbrowser, 0)

        Return m_runtime_webbrowser

      End Get
    End Property

    ''' <summary>
    ''' Returns False after showing a message when the help source is Nothing or empty. The "GOTO:"
    ''' prefix is matched case-insensitively, and Substring(5) strips it, so "goto:address"
    ''' navigates to "address".
    ''' </summary>
    Public Function LoadObject(ByVal obj As Kernel.EH_DefinitionObject) As Boolean
      Dim Help_Syntax As String = obj.HtmlHelp_Source()

      If Help_Syntax Is Nothing OrElse _
         Help_Syntax.Length = 0 Then
        MsgBox("We're sorry. Help is not yet available for this object", MsgBoxStyle.Information, "Help: " & Me.Name)
        Return False
      End If

      If Help_Syntax.ToUpperInvariant.StartsWith("GOTO:") Then
        Help_Syntax = Help_Syntax.Substring(5)
        Me.LoadRemoteHTML(Help_Syntax)
      Else
        Me.LoadHTML(Help_Syntax)
      End If
      Return True
    End Function

    Public Sub LoadHTML(ByVal syntax As String)
      BrowserControl.DocumentText = syntax
    End Sub

    Public Sub LoadHTML(ByVal syntax As EH_HtmlFormatter)
      BrowserControl.DocumentText = syntax.HtmlFormat
    End Sub

    Public Sub LoadRemoteHTML(ByVal uri As String)
      BrowserControl.Navigate(uri)
    End Sub

#End Region

  End Class

End Namespace
