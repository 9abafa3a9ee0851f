' Shows the program's log as HTML in a browser control that fills the form, filtered by three
' toggle buttons for info, warnings and errors, and lets the user save the shown page to a file.
' CreateLog rebuilds the whole page when the form loads and whenever a filter button is clicked. A
' flag keeps CreateLog from building anything before Load has run. Escape closes the form with a
' Cancel result.
Imports Grasshopper.Kernel

Imports System
Imports System.IO
Imports System.Windows.Forms


Namespace Grasshopper.GUI
    Partial Public Class EH_LogViewer

#Region " Members "

        ''' <summary>
        ''' Stays True until the Load handler runs, so any CreateLog call made before then returns
        ''' without building the page.
        ''' </summary>
        Protected m_preventcreation As Boolean = True


        Public Sub New()
            InitializeComponent()
        End Sub

#End Region

#Region " Form Initialisation "

        Private Sub EH_LogViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            EH_WindowsControlUtil.FixTextRenderingDefault(Controls)
            ' The flag is cleared just before the first CreateLog so that this call builds the
            ' log.
            m_preventcreation = False
            CreateLog()
        End Sub
        Private Sub EH_LogViewer_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
            If e.KeyCode = Keys.Escape Then
                Hide()
                ' Setting DialogResult ends a modally shown form; Close also covers a form shown
                ' modelessly.
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Close()
            End If
        End Sub

#End Region

#Region " WebBrowser Controls "

        Private m_runtime_webbrowser As WebBrowser
        ''' <summary>
        ''' Created on first access and then reused. SetChildIndex 0 puts it first in the z-order,
        ''' so its Fill docking takes whatever space the other docked controls leave.
        ''' </summary>
        Public ReadOnly Property BrowserControl() As WebBrowser
            Get
                If m_runtime_webbrowser IsNot Nothing Then Return m_runtime_webbrowser

                m_runtime_webbrowser = New WebBrowser
                m_runtime_webbrowser.Dock = DockStyle.Fill
                m_runtime_webbrowser.AllowWebBrowserDrop = False

                Me.Controls.Add(m_runtime_webbrowser)
                Me.Controls.SetChildIndex(m_runtime_webbrowser, 0)

                Return m_runtime_webbrowser
            End Get
        End Property

#End Region

#Region " Log Generation "

        Protected Sub CreateLog()
            If m_preventcreation Then Return

            ' Each button's checked state picks which message kinds EH_LogServer includes, and
            ' assigning DocumentText replaces the previous page.
            BrowserControl.DocumentText = EH_LogServer.CreateHTML(btnInfo.Checked, btnWarnings.Checked, btnErrors.Checked)
        End Sub

        Private Sub btnInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInfo.Click
            CreateLog()
        End Sub
        Private Sub btnWarnings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWarnings.Click
            CreateLog()
        End Sub
        Private Sub btnErrors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnErrors.Click
            CreateLog()
        End Sub
        Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
            Dim dialog As New SaveFileDialog()
            dialog.Title = "Save Grasshopper log"
            dialog.FileName = "GrasshopperLog"
            dialog.Filter = "HTML document (*.html)|*.htm;*.html"
            Dim rc As DialogResult = dialog.ShowDialog()
            If rc = System.Windows.Forms.DialogResult.OK Then
                ' The file gets exactly the HTML now on screen, so it uses the current filter and
                ' not the full log.
                Dim writer As New StreamWriter(dialog.FileName)
                writer.Write(BrowserControl.DocumentText)
                writer.Close()
            End If
        End Sub

#End Region

    End Class

End Namespace
