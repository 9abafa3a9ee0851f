Imports System.Runtime.InteropServices
Imports System.IO
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI

#Region "EH_CursorServer"

    '<Note> m_Cursors will be a map of cursor names, leading to paths.
    'This way, corrupt cursor files will not bring down the entire system.
    'If a particular cursor fails, it should be tested for (before rendering),
    'in which case, the system will simply use the default cursor.
    'Incidentally, this also makes finding parsing bugs a lot easier.
    Public NotInheritable Class EH_CursorServer
#Region "Members"
        ''' <summary>
        ''' Maps upper-cased cursor names to file paths. Lookups upper-case the name too, so names
        ''' are case-insensitive.
        ''' </summary>
        Protected m_Cursors As SortedDictionary(Of String, String)
        Private Declare Function LoadCursorFromFile Lib "user32.dll" (ByVal lpFileName As String) As IntPtr
        ''' <summary>
        ''' Maps cursor file paths to the HCURSOR loaded from them, so each file is loaded once.
        ''' </summary>
        Private m_Handles As New Dictionary(Of String, IntPtr)
#End Region
#Region "Constructor"
        Public Sub New()
            m_Cursors = New SortedDictionary(Of String, String)

            ReferenceCursors()
        End Sub
#End Region

#Region "Functions"
        Public Function ReferenceCursors() As Integer

            ' The 8bit folder is the default. The 32bit folder is used on NT 5.1 and later.
            ' Replace collapses a doubled separator when the base directory ends in a backslash,
            ' e.g. "Base\" gives "Base\\Cursors", then "Base\Cursors".
            Dim baseDirectory As String = String.Format("{0}\Cursors\8bit", EH_InstanceServer.BaseDirectory).Replace("\\", "\")
            Dim osver As OperatingSystem = Environment.OSVersion
            Select Case osver.Platform
                Case PlatformID.Win32NT
                    Select Case osver.Version.Major
                        Case 5
                            If osver.Version.Minor >= 1 Then baseDirectory = String.Format("{0}\Cursors\32bit", EH_InstanceServer.BaseDirectory).Replace("\\", "\")
                        Case Is > 5
                            baseDirectory = String.Format("{0}\Cursors\32bit", EH_InstanceServer.BaseDirectory).Replace("\\", "\")
                        Case Else

                    End Select
                Case Else

            End Select

            ' A missing folder returns 0 and leaves the map unchanged.
            If Directory.Exists(baseDirectory) = False Then Return 0
            Return ReferenceCursors(baseDirectory)

        End Function
        Public Function ReferenceCursors(ByVal iDirectory As String) As Integer

            ' Searches subfolders too, so the same file name can appear more than once.
            Dim fileList() As String = Directory.GetFiles(iDirectory, "*.cur", SearchOption.AllDirectories)
            If fileList Is Nothing = True Then Return 0
            If fileList.Length = 0 Then Return 0

            Dim counter As Integer = 0
            If fileList Is Nothing = False Then
                Dim cursorName As String
                For Each fName As String In fileList
                    cursorName = Path.GetFileNameWithoutExtension(fName)
                    ' Removing first lets a later file with the same name replace an earlier one
                    ' instead of Add throwing on a duplicate key. The counter still counts both
                    ' files.
                    DereferenceCursor(cursorName)
                    m_Cursors.Add(cursorName.ToUpper, fName)
                    counter += 1
                Next
            End If
            Return counter
        End Function
        Public ReadOnly Property Count() As Integer
            Get
                Return m_Cursors.Count
            End Get
        End Property
        Public Function IsCursor(ByVal iName As String) As Boolean
            Return m_Cursors.ContainsKey(iName.ToUpper())
        End Function
        Public Function DereferenceCursor(ByVal iName As String) As Boolean
            Return m_Cursors.Remove(iName.ToUpper())
        End Function

        ''' <summary>
        ''' Loads the cursor file once and wraps its handle in a new Cursor on every call. An unknown name, a Nothing name or a
        ''' load failure gives the default cursor.
        ''' </summary>
        Default Public ReadOnly Property Cursor(ByVal iName As String) As Cursor
            Get
                Try
                    iName = iName.ToUpper()
                    If m_Cursors.ContainsKey(iName) = False Then Return Cursors.Default

                    'The HCURSOR instances are saved per file path and reused.
                    Dim fileName As String = m_Cursors(iName)
                    Dim handle As IntPtr
                    If m_Handles.TryGetValue(fileName, handle) = False Then
                        handle = LoadCursorFromFile(fileName)
                        If handle <> IntPtr.Zero Then m_Handles.Add(fileName, handle)
                    End If
                    Dim newCursor As Cursor = New Cursor(handle)

                    Return newCursor
                Catch ex As Exception
                    Return Cursors.Default
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Returns False only for a Nothing control. An unknown name still attaches the default
        ''' cursor and returns True.
        ''' </summary>
        Public Function AttachCursor(ByVal iControl As Control, ByVal iName As String) As Boolean
            If iControl Is Nothing = True Then Return False
            iControl.Cursor = Cursor(iName)
            Return True
        End Function
        Public Function ResetCursor(ByVal iControl As Control) As Boolean
            If iControl Is Nothing = True Then Return False
            iControl.Cursor = Cursors.Default
            Return True
        End Function
#End Region

    End Class
#End Region

End Namespace
