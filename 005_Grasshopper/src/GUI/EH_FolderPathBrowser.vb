' A user control that pairs a text box with a browse button for picking a folder or a file path.
' It works in folder mode when Filter is null or empty and in file mode otherwise. The text turns
' red whenever the path fails the current check: existence on disk when RequireExisting is True,
' or only the path's shape when it is False. Setting Path or Filter, or typing, recolours the text
' right away. PathChanged is raised only when Return is pressed or a browse dialog is confirmed.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports GH_IO.Serialization
Imports System.IO
Namespace Grasshopper.GUI
Partial Public Class EH_FolderPathBrowser
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' nPath is the text box contents when the event fires; typing alone or setting Path in code
    ''' does not raise it.
    ''' </summary>
    Public Event PathChanged(ByVal sender As EH_FolderPathBrowser, ByVal nPath As String)

    ''' <summary>
    ''' True makes validity mean the folder or file exists and makes file mode use an open dialog;
    ''' False checks only the path's shape and uses a save dialog.
    ''' </summary>
    Protected m_RequiresExisting As Boolean = True
    Protected m_BrowseText As String = String.Empty
    ''' <summary>
    ''' Passed unchanged to the file dialogs; its emptiness alone decides between folder and file
    ''' mode.
    ''' </summary>
    Protected m_Filter As String = Nothing

    Public Property Path() As String
        Get
            Return txtPath.Text
        End Get
        Set(ByVal value As String)
            txtPath.Text = value
            ReevaluateValidity()
        End Set
    End Property

    Public Property BrowseText() As String
        Get
            Return m_BrowseText
        End Get
        Set(ByVal value As String)
            m_BrowseText = value
        End Set
    End Property
    Public Property Filter() As String
        Get
            Return m_Filter
        End Get
        Set(ByVal value As String)
            m_Filter = value
            ' A new filter can switch between folder and file mode, so the colour is recomputed
            ' under the other rule.
            ReevaluateValidity()
        End Set
    End Property
    Public Property RequireExisting() As Boolean
        Get
            Return m_RequiresExisting
        End Get
        Set(ByVal value As Boolean)
            m_RequiresExisting = value
        End Set
    End Property

    Public ReadOnly Property IsFolderBrowser() As Boolean
        Get
            Return String.IsNullOrEmpty(m_Filter)
        End Get
    End Property
    Public ReadOnly Property IsFileBrowser() As Boolean
        Get
            Return Not IsFolderBrowser
        End Get
    End Property

    Private Sub txtPath_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPath.TextChanged
        ReevaluateValidity()
    End Sub
    Private Sub txtPath_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPath.KeyDown
        Select Case e.KeyCode
            Case Keys.Return
                RaiseEvent PathChanged(Me, txtPath.Text)
        End Select
    End Sub

    ''' <summary>
    ''' Sets the text colour from RequireExisting and the mode. For example, with RequireExisting
    ''' False in file mode, "C:\data\out.csv" is judged only by whether "C:\data" is well formed,
    ''' and the file need not exist.
    ''' </summary>
    Private Sub ReevaluateValidity()
        If RequireExisting = False Then
            If IsFolderBrowser Then
                If IsValidPath(txtPath.Text) Then
                    txtPath.ForeColor = SystemColors.ControlText
                Else
                    txtPath.ForeColor = Color.Red
                End If
            ElseIf IsFileBrowser Then
                ' Any exception while extracting the directory counts as invalid. For a bare root
                ' such as "C:\" the directory is Nothing, which IsValidPath also reports as
                ' invalid.
                Try
                    Dim nDirectory As String = System.IO.Path.GetDirectoryName(txtPath.Text)
                    If IsValidPath(nDirectory) Then
                        txtPath.ForeColor = SystemColors.ControlText
                    Else
                        txtPath.ForeColor = Color.Red
                    End If
                Catch ex As Exception
                    txtPath.ForeColor = Color.Red
                End Try
            End If
        Else
            If IsFolderBrowser Then
                If System.IO.Directory.Exists(txtPath.Text) Then
                    txtPath.ForeColor = SystemColors.ControlText
                Else
                    txtPath.ForeColor = Color.Red
                End If
            ElseIf IsFileBrowser Then
                If System.IO.File.Exists(txtPath.Text) Then
                    txtPath.ForeColor = SystemColors.ControlText
                Else
                    txtPath.ForeColor = Color.Red
                End If
            End If
        End If
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        If IsFolderBrowser Then
            ' PathChanged fires only on OK; the dialog has already written the selection through
            ' the Path setter, which also recoloured the text.
            If BrowseForFolder() = DialogResult.OK Then RaiseEvent PathChanged(Me, txtPath.Text)
        Else
            If BrowseForFile() = DialogResult.OK Then RaiseEvent PathChanged(Me, txtPath.Text)
        End If
    End Sub

    ''' <summary>
    ''' Opens at the current path and returns Cancel for every result other than OK, so callers can
    ''' test for OK alone.
    ''' </summary>
    Private Function BrowseForFolder() As DialogResult

        Using BD As New FolderBrowserDialog()
        BD.Description = m_BrowseText
        BD.ShowNewFolderButton = True
        BD.SelectedPath = Me.Path
        Dim R As DialogResult = BD.ShowDialog()
        If R = DialogResult.OK Then
            Me.Path = BD.SelectedPath
            Return DialogResult.OK
        End If
        End Using
        Return DialogResult.Cancel
    End Function

    Private Function BrowseForFile() As DialogResult
        ' RequireExisting chooses the open dialog, which picks existing files, over the save
        ' dialog, which allows new names.
        If RequireExisting Then
            Using OD As New OpenFileDialog()
            OD.Title = m_BrowseText
            OD.FileName = Me.Path
            OD.Filter = m_Filter
            Dim R As DialogResult = OD.ShowDialog
            If R = DialogResult.OK Then
                Me.Path = OD.FileName
                Return DialogResult.OK
            End If
            End Using
        Else
            Using SD As New SaveFileDialog()
            SD.Title = m_BrowseText
            SD.FileName = Me.Path
            SD.Filter = m_Filter
            Dim R As DialogResult = SD.ShowDialog
            If R = DialogResult.OK Then
                Me.Path = SD.FileName
                Return DialogResult.OK
            End If
            End Using
        End If
        Return DialogResult.Cancel
    End Function

    ''' <summary>
    ''' The child controls follow the control's own enabled state and background colour.
    ''' </summary>
    Private Sub EH_FolderPathBrowser_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        txtPath.Enabled = Me.Enabled
        btnBrowse.Enabled = Me.Enabled
    End Sub
    Private Sub EH_FolderPathBrowser_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
        txtPath.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' Checks the path's shape without touching the disk. A root of 248 or more characters is
    ''' rejected. Otherwise the regex allows an optional "X:\" or "\\" root, then
    ''' backslash-separated segments that may be "." or "..", and a final name. Names may not start
    ''' or end with a dot or a space or contain \ / : * ? " | &lt; &gt;. "C:\a\b" passes; "C:\a\b."
    ''' and "C:\" fail. Any exception, for example from null input, gives False.
    ''' </summary>
    Shared Function IsValidPath(ByVal pathString As String) As Boolean
        Try
            Dim rootPathLength As Integer = System.IO.Path.GetPathRoot(pathString).Length
            If rootPathLength >= 248 Then
                Return False
            Else
                Return System.Text.RegularExpressions.Regex.IsMatch(pathString, "^(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?))\\)*[^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?$")
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
