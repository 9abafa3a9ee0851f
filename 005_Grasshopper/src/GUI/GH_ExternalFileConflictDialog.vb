' Resolves a conflict between two external files: the user either loads one of them or deletes
' one, which means loading the other. Each button handler records the choice in a code and closes
' the dialog with OK, so callers read LoadFileCode after the dialog returns.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Namespace Grasshopper.GUI
  Partial Public Class GH_ExternalFileConflictDialog
    Public Sub New()
      Me.InitializeComponent()
    End Sub

    Private Sub GH_ExternalFileConflictDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Public Property FilePathA As String
      Get
        Return FileA.File
      End Get
      Set(value As String)
        FileA.File = value
      End Set
    End Property
    Public Property FilePathB As String
      Get
        Return FileB.File
      End Get
      Set(value As String)
        FileB.File = value
      End Set
    End Property

    ''' <summary>
    ''' Stays 0 unless a button handler runs. 1 means load file A and 2 means load file B.
    ''' </summary>
    Private m_loadFile As Integer = 0
    Public ReadOnly Property LoadFileCode As Integer
      Get
        Return m_loadFile
      End Get
    End Property

    ''' <summary>
    ''' Deleting A leaves B to load, hence code 2. The code is set before the delete, so it holds
    ''' even if deleting fails.
    ''' </summary>
    Private Sub FileA_FileDeleteClicked() Handles FileA.FileDeleteClicked
      m_loadFile = 2
      ProperDeleteFile(FilePathA)
      Me.DialogResult = DialogResult.OK
    End Sub
    Private Sub FileB_FileDeleteClicked() Handles FileB.FileDeleteClicked
      m_loadFile = 1
      ProperDeleteFile(FilePathB)
      Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub FileA_FileLoadClicked() Handles FileA.FileLoadClicked
      m_loadFile = 1
      Me.DialogResult = DialogResult.OK
    End Sub
    Private Sub FileB_FileLoadClicked() Handles FileB.FileLoadClicked
      m_loadFile = 2
      Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Sends the target to the Recycle Bin, or the whole containing folder when that folder lists
    ''' no files and no subfolders. Any exception is swallowed, so the dialog still closes with OK.
    ''' </summary>
    Private Sub ProperDeleteFile(file As String)
      Try
        Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(file)
        Dim dirInfo = fileInfo.DirectoryName
        Dim files = Directory.GetFiles(dirInfo)
        Dim dirs = Directory.GetDirectories(dirInfo)
        If files.Length = 0 AndAlso dirs.Length = 0 Then
          FileSystem.DeleteDirectory(dirInfo, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin)
        Else
          FileSystem.DeleteFile(file, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin)
        End If
      Catch ex As Exception
      End Try
    End Sub
  End Class
End Namespace
