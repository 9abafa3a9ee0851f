' A text box and a Browse button that edit either a folder path or a file path. An empty Filter
' makes it a folder browser; any other Filter makes it a file browser using that filter. Each edit
' recolours the text through ReevaluateValidity and raises PathChanged. With RequireExisting the
' path must exist on disk, and Browse opens an open-file dialog; otherwise only the path's form is
' checked, and Browse opens a save-file dialog.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Grasshopper.GUI
  Partial Public Class GH_FolderPathBrowser

#Region " Properties "

    Public Event PathChanged As PathChangedEventHandler

    Private m_requiresExisting As Boolean = True
    Private m_browseText As String = String.Empty
    ''' <summary>
    ''' Nothing or empty selects folder mode; otherwise it becomes the Filter string of the file
    ''' dialogs.
    ''' </summary>
    Private m_filter As String = Nothing

    Public Property Path() As String
      Get
        Return txtPath.Text
      End Get
      Set
        ' Assigning the text raises TextChanged only when the value differs, so the explicit
        ' re-check also covers assigning the same text.
        txtPath.Text = Value
        ReevaluateValidity()
      End Set
    End Property
    Public Property BrowseText() As String
      Get
        Return m_browseText
      End Get
      Set
        m_browseText = Value
      End Set
    End Property
    Public Property Filter() As String
      Get
        Return m_filter
      End Get
      Set
        m_filter = Value
        ' A new filter can switch between folder and file mode, so the colour is recomputed.
        ReevaluateValidity()
      End Set
    End Property
    Public Property RequireExisting() As Boolean
      Get
        Return m_requiresExisting
      End Get
      Set
        ' Unlike Path and Filter, changing this does not recolour the text until the next edit.
        m_requiresExisting = Value
      End Set
    End Property

    Public ReadOnly Property IsFolderBrowser() As Boolean
      Get
        Return String.IsNullOrEmpty(m_filter)
      End Get
    End Property
    Public ReadOnly Property IsFileBrowser() As Boolean
      Get
        Return Not IsFolderBrowser
      End Get
    End Property
#End Region

    Public Sub New()

      'This call is required by the Windows Form Designer.
      InitializeComponent()

      'Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub txtPath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtPath.TextChanged
      ReevaluateValidity()
      RaiseEvent PathChanged(Me, txtPath.Text)
    End Sub

    Private Sub txtPath_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPath.KeyDown
      Select Case e.KeyCode
        Case Keys.Enter

      End Select
    End Sub

    ''' <summary>
    ''' Red marks an unusable path. Without RequireExisting, folder mode checks the whole text and
    ''' file mode checks only the directory part, so "C:\Data\out.txt" passes when "C:\Data" does;
    ''' an exception from GetDirectoryName also gives red. With RequireExisting the folder or file
    ''' must exist.
    ''' </summary>
    Private Sub ReevaluateValidity()
      If Not (RequireExisting) Then
        If IsFolderBrowser Then
          If IsValidPath(txtPath.Text) Then
            txtPath.ForeColor = SystemColors.ControlText
          Else
            txtPath.ForeColor = Color.Red
          End If
        ElseIf IsFileBrowser Then
          Try
            If IsValidPath(IO.Path.GetDirectoryName(txtPath.Text)) Then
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
          If IO.Directory.Exists(txtPath.Text) Then
            txtPath.ForeColor = SystemColors.ControlText
          Else
            txtPath.ForeColor = Color.Red
          End If
        ElseIf IsFileBrowser Then
          If IO.File.Exists(txtPath.Text) Then
            txtPath.ForeColor = SystemColors.ControlText
          Else
            txtPath.ForeColor = Color.Red
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' A successful browse raises PathChanged here, again inside the browse function, and once more
    ''' through TextChanged if the text changed. Handlers can therefore see the same path several
    ''' times.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
      If IsFolderBrowser Then
        If (BrowseForFolder() = System.Windows.Forms.DialogResult.OK) Then
          RaiseEvent PathChanged(Me, txtPath.Text)
        End If
      Else
        If (BrowseForFile() = System.Windows.Forms.DialogResult.OK) Then
          RaiseEvent PathChanged(Me, txtPath.Text)
        End If
      End If
    End Sub

    Private Function BrowseForFolder() As System.Windows.Forms.DialogResult
      Using Browser As New FolderBrowserDialog
      Browser.Description = m_browseText
      Browser.ShowNewFolderButton = True

      Try
        ' Pre-selects the current text only when it names an existing folder; errors from
        ' malformed text are ignored.
        If IO.Directory.Exists(Path) Then Browser.SelectedPath = Path
      Catch ex As Exception

      End Try

      Dim btnResult As System.Windows.Forms.DialogResult = Browser.ShowDialog(Me.FindForm())

      If (btnResult = System.Windows.Forms.DialogResult.OK) Then
        Path = Browser.SelectedPath
        RaiseEvent PathChanged(Me, Path)
        Return System.Windows.Forms.DialogResult.OK
      Else
        Return System.Windows.Forms.DialogResult.Cancel
      End If
      End Using
    End Function
    ''' <summary>
    ''' The chosen dialog starts from the current path only if that file already exists.
    ''' </summary>
    Private Function BrowseForFile() As System.Windows.Forms.DialogResult
      If RequireExisting Then
        Using Browser As New OpenFileDialog
        Browser.Title = BrowseText
        Browser.Filter = Filter

        Try
          If IO.File.Exists(Path) Then Browser.FileName = Path
        Catch ex As Exception

        End Try

        Dim btnResult As System.Windows.Forms.DialogResult = Browser.ShowDialog(Me.FindForm())

        If (btnResult = System.Windows.Forms.DialogResult.OK) Then
          Path = Browser.FileName
          RaiseEvent PathChanged(Me, Path)
          Return System.Windows.Forms.DialogResult.OK
        Else
          Return System.Windows.Forms.DialogResult.Cancel
        End If
        End Using
      Else
        Using Browser As New SaveFileDialog
        Browser.Title = BrowseText
        Browser.Filter = Filter

        Try
          If IO.File.Exists(Path) Then Browser.FileName = Path
        Catch ex As Exception

        End Try

        Dim btnResult As System.Windows.Forms.DialogResult = Browser.ShowDialog(Me.FindForm())

        If (btnResult = System.Windows.Forms.DialogResult.OK) Then
          Path = Browser.FileName
          RaiseEvent PathChanged(Me, Path)
          Return System.Windows.Forms.DialogResult.OK
        Else
          Return System.Windows.Forms.DialogResult.Cancel
        End If
        End Using
      End If
    End Function

    Private Sub GH_FolderPathBrowser_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EnabledChanged
      If (Enabled) Then
        txtPath.ReadOnly = False
      Else
        txtPath.ReadOnly = True
      End If

      txtPath.Enabled = Enabled
      btnBrowse.Enabled = Enabled
    End Sub
    Private Sub GH_FolderPathBrowser_BackColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.BackColorChanged
      txtPath.BackColor = BackColor
    End Sub

    ''' <summary>
    ''' A root of 248 characters or more, or any exception such as from null text, gives False.
    ''' </summary>
    Public Shared Function IsValidPath(ByVal pathString As String) As Boolean
      Try
        If (IO.Path.GetPathRoot(pathString).Length >= 248) Then
          Return False
        End If

        ' The pattern below is written for Windows paths: a rooted path of a system with '/' as
        ' separator is checked in that form.
        If (IO.Path.DirectorySeparatorChar = "/"c) Then pathString = pathString.TrimStart("/"c).Replace("/"c, "\"c)
        ' Accepts an optional drive or leading backslash root, then backslash-separated segments
        ' that are ".", "..", or names that neither start nor end with a dot or space and contain
        ' none of \ / : * ? " | < >. For example "C:\Data\file.txt" matches, but "C:\Data\" fails
        ' because the last segment may not be empty.
        Return Regex.IsMatch(pathString, "^(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?))\\)*[^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?$")
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Places the text box 5 pixels from the left edge, ending 3 pixels before the Browse button,
    ''' and centres it vertically. For example, a client area 30 high with a box 20 high puts the
    ''' box's top at 15 - 10 = 5.
    ''' </summary>
    Private Sub GH_FolderPathBrowser_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
      txtPath.Left = ClientRectangle.Left + 5
      txtPath.Width = btnBrowse.Left - ClientRectangle.Left - 8
      txtPath.Top = (ClientRectangle.Top + ClientRectangle.Bottom) \ 2 - txtPath.Height \ 2
    End Sub

    Public Delegate Sub PathChangedEventHandler(ByVal sender As GH_FolderPathBrowser, ByVal nPath As String)

  End Class
End Namespace
