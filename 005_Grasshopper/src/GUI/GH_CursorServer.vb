Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports System.IO

Namespace Grasshopper.GUI
''' <summary>
''' Helper class that manages cursors.
''' </summary>
Public NotInheritable Class GH_CursorServer

  ''' <summary>
  ''' Keys are upper-case file names without extension, so every lookup is case-insensitive.
  ''' </summary>
  Private m_cursors As SortedDictionary(Of String, Cursor)

  <DllImport("user32.dll")>
  Private Shared Function LoadCursorFromFile(lpFileName As String) As IntPtr
  End Function

  Friend Sub New()
    m_cursors = New SortedDictionary(Of String, Cursor)
    ReferenceCursors()
  End Sub

  Private Function ReferenceCursors() As Integer
    ' Looks in the Cursors subfolder of the plug-in folder; a missing folder gives 0.
    Dim folder As String = Folders.PluginFolder & "Cursors" & Path.DirectorySeparatorChar
    If Not Directory.Exists(folder) Then Return 0

    Return ReferenceCursors(folder)
  End Function

  ''' <summary>
  ''' Loads all cursors in a given folder into the server.
  ''' </summary>
  ''' <param name="folder">Folder to scan for cursors. All sub directories will be included.</param>
  ''' <returns>The total number of (new) cursors assigned.</returns>
  Public Function ReferenceCursors(folder As String) As Integer
    Dim rc As Integer = 0

    Try
      ' Get all filenames.
      Dim files() As String = Directory.GetFiles(folder, "*.cur", SearchOption.AllDirectories)
      If files Is Nothing Then Return 0
      If files.Length = 0 Then Return 0

      ' Process all icon files in place we could find.
      For Each filename As String In files

        ' A file that fails is skipped alone; rc counts only the cursors actually stored.
        Try
          Dim name As String = Path.GetFileNameWithoutExtension(filename)
          Dim loadedCursor As New Cursor(LoadCursorFromFile(filename))

          ' An existing cursor with the same name is disposed and replaced, so the last file found
          ' wins across subfolders. Without this, Add would throw on the duplicate key.
          DereferenceCursor(name)
          m_cursors.Add(name.ToUpperInvariant, loadedCursor)

          rc += 1

        Catch ex As Exception
          ' This is so rare.
          ' Let it go!
        End Try
      Next

      Return rc

    Catch ex As Exception
      ' We are not logging exceptions at this point because something very innocent like
      ' a weird network path was giving us exceptions where we'd end up with tons of error dialogs.
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Disposes all held references.
  ''' </summary>
  Friend Sub DereferenceAllCursors()
    ' The cursors are disposed, so controls should not keep using them afterwards.
    For Each entry In m_cursors
      entry.Value.Dispose()
    Next
    m_cursors.Clear()
  End Sub

  Private Function DereferenceCursor(name As String) As Boolean
    name = name.ToUpperInvariant

    If Not m_cursors.ContainsKey(name) Then Return False
    m_cursors(name).Dispose()
    m_cursors.Remove(name)
    Return True
  End Function

  Public ReadOnly Property Count As Integer
    Get
      Return m_cursors.Count
    End Get
  End Property
  Public Function IsCursor(name As String) As Boolean
    Return m_cursors.ContainsKey(name.ToUpperInvariant)
  End Function
  Public Function Cursor(name As String) As Cursor
    name = name.ToUpperInvariant
    ' Unknown names fall back to Cursors.Default, so AttachCursor still returns True for them.
    If Not m_cursors.ContainsKey(name) Then Return Cursors.Default
    Return m_cursors(name)
  End Function

  ''' <summary>
  ''' Sets the current cursor to a cursor that has been registered with the Server.
  ''' </summary>
  ''' <param name="control">Control to attach cursor to.</param>
  ''' <param name="name">Name of cursor.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Function AttachCursor(control As Control, name As String) As Boolean
    If control Is Nothing Then Return False
    control.Cursor = Cursor(name)
    Return True
  End Function
  ''' <summary>
  ''' Resets the current cursor to the default cursor.
  ''' </summary>
  ''' <param name="control">Control to reset.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Function ResetCursor(control As Control) As Boolean
    If control Is Nothing Then Return False
    control.Cursor = Cursors.Default
    Return True
  End Function

End Class
End Namespace
