Imports System.Globalization
Imports System.IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' A named table of settings. Values are kept as invariant text under their keys. A persistent
  ''' table is read from and written to a file of its name in the settings folder; a table that is
  ''' not persistent lives in memory (and in the archive of whoever writes it).
  ''' </summary>
  Public Class GH_SettingsServer
    Private ReadOnly m_name As String
    Private ReadOnly m_persistent As Boolean
    ''' <summary>
    ''' Ordinal comparison makes keys case-sensitive, so "Zoom" and "zoom" are separate entries. The
    ''' sorted dictionary also fixes the order in which Write enumerates the pairs.
    ''' </summary>
    Private ReadOnly m_values As New SortedDictionary(Of String, String)(StringComparer.Ordinal)

    Public Sub New(ByVal name As String, Optional ByVal persistent As Boolean = True)
      m_name = name
      m_persistent = persistent
      ' The file is read at construction, so SettingsFolder must already point at the right folder
      ' before a persistent table is created.
      If m_persistent Then ReadPersistentSettings()
    End Sub

    ''' <summary>Folder where persistent tables are stored.</summary>
    Public Shared Property SettingsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Grasshopper")

    Public ReadOnly Property Name As String
      Get
        Return m_name
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return m_values.Count
      End Get
    End Property

    Public ReadOnly Property Keys As List(Of String)
      Get
        ' This returns a copy of the keys, so the caller can keep or change the list while values
        ' are added to or removed from the table.
        Return New List(Of String)(m_values.Keys)
      End Get
    End Property

    Public Function ContainsKey(ByVal key As String) As Boolean
      Return m_values.ContainsKey(key)
    End Function

    Public Sub Clear()
      m_values.Clear()
    End Sub

    Public Sub DeleteValue(ByVal key As String)
      ' Removing a key that is absent does nothing.
      m_values.Remove(key)
    End Sub

#Region "values"
    ''' <summary>
    ''' Returns Nothing for an absent key, and each GetValue overload falls back to its default on
    ''' that. A stored empty string is not treated as absent.
    ''' </summary>
    Private Function Raw(ByVal key As String) As String
      Dim s As String = Nothing
      If m_values.TryGetValue(key, s) Then Return s
      Return Nothing
    End Function

    ''' <summary>
    ''' Parses exactly count comma-separated integers, as the Point, Size and Rectangle setters
    ''' write them. Any other count or any unparsable part gives Nothing. For example, "10,20" with
    ''' count 4 gives Nothing, while " 20" still parses because NumberStyles.Integer allows
    ''' surrounding white space.
    ''' </summary>
    Private Shared Function Ints(ByVal s As String, ByVal count As Integer) As Integer()
      If s Is Nothing Then Return Nothing
      Dim parts As String() = s.Split(","c)
      If parts.Length <> count Then Return Nothing
      Dim rc(count - 1) As Integer
      For i As Integer = 0 To count - 1
        If Not Integer.TryParse(parts(i), NumberStyles.Integer, CultureInfo.InvariantCulture, rc(i)) Then Return Nothing
      Next
      Return rc
    End Function

    Public Sub SetValue(ByVal key As String, ByVal value As Boolean)
      ' Stored in lowercase. Boolean.TryParse ignores case, so the value reads back.
      m_values(key) = If(value, "true", "false")
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Integer)
      m_values(key) = value.ToString(CultureInfo.InvariantCulture)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Double)
      ' The "R" round-trip format makes the parsed double equal the one stored.
      m_values(key) = value.ToString("R", CultureInfo.InvariantCulture)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As String)
      ' A Nothing value is stored as an empty string. GetValue(String) then returns "" rather than
      ' its default.
      m_values(key) = If(value, String.Empty)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Guid)
      m_values(key) = value.ToString()
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As DateTime)
      ' The "o" format keeps the DateTimeKind. GetValue parses it with RoundtripKind, so UTC and
      ' local values come back with the same Kind.
      m_values(key) = value.ToString("o", CultureInfo.InvariantCulture)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Color)
      ' A colour is kept only as its packed ARGB integer, so a named colour comes back as a plain
      ' ARGB colour.
      m_values(key) = value.ToArgb().ToString(CultureInfo.InvariantCulture)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Point)
      m_values(key) = String.Format(CultureInfo.InvariantCulture, "{0},{1}", value.X, value.Y)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Size)
      m_values(key) = String.Format(CultureInfo.InvariantCulture, "{0},{1}", value.Width, value.Height)
    End Sub
    Public Sub SetValue(ByVal key As String, ByVal value As Rectangle)
      ' For example, Rectangle(10, 20, 300, 400) is stored as "10,20,300,400".
      m_values(key) = String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", value.X, value.Y, value.Width, value.Height)
    End Sub

    Public Function GetValue(ByVal key As String, ByVal [default] As Boolean) As Boolean
      Dim s As String = Raw(key)
      Dim rc As Boolean
      ' Keys carry no type. Text written by another overload, such as "42" under the same key,
      ' fails to parse here, and the default is returned.
      If s IsNot Nothing AndAlso Boolean.TryParse(s, rc) Then Return rc
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Integer) As Integer
      Dim s As String = Raw(key)
      Dim rc As Integer
      If s IsNot Nothing AndAlso Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, rc) Then Return rc
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Double) As Double
      Dim s As String = Raw(key)
      Dim rc As Double
      If s IsNot Nothing AndAlso Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, rc) Then Return rc
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As String) As String
      Dim s As String = Raw(key)
      ' Unlike the other overloads, any stored text is returned, including an empty string.
      If s IsNot Nothing Then Return s
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Guid) As Guid
      Dim s As String = Raw(key)
      Dim rc As Guid
      If s IsNot Nothing AndAlso Guid.TryParse(s, rc) Then Return rc
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As DateTime) As DateTime
      Dim s As String = Raw(key)
      Dim rc As DateTime
      If s IsNot Nothing AndAlso DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, rc) Then Return rc
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Color) As Color
      Dim s As String = Raw(key)
      Dim rc As Integer
      If s IsNot Nothing AndAlso Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, rc) Then Return Color.FromArgb(rc)
      Return [default]
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Point) As Point
      ' A missing key gives Nothing from Raw. Ints passes that Nothing through, so the default is
      ' returned.
      Dim v As Integer() = Ints(Raw(key), 2)
      If v Is Nothing Then Return [default]
      Return New Point(v(0), v(1))
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Size) As Size
      Dim v As Integer() = Ints(Raw(key), 2)
      If v Is Nothing Then Return [default]
      Return New Size(v(0), v(1))
    End Function
    Public Function GetValue(ByVal key As String, ByVal [default] As Rectangle) As Rectangle
      Dim v As Integer() = Ints(Raw(key), 4)
      If v Is Nothing Then Return [default]
      Return New Rectangle(v(0), v(1), v(2), v(3))
    End Function
#End Region

#Region "persistence"
    Private ReadOnly Property FilePath As String
      Get
        ' The table name is used directly as the file name, so "Canvas" maps to
        ' SettingsFolder\Canvas.xml.
        Return Path.Combine(SettingsFolder, m_name & ".xml")
      End Get
    End Property

    Private Sub ReadPersistentSettings()
      Dim file As String = FilePath
      ' Without a file the table simply starts empty.
      If Not IO.File.Exists(file) Then Return
      Try
        Dim archive As New GH_Archive()
        ' If the archive cannot be read, no values are loaded.
        If Not archive.ReadFromFile(file) Then Return
        Read(archive.GetRootNode)
      Catch ex As Exception
        ' A damaged settings file starts the table empty.
        m_values.Clear()
      End Try
    End Sub

    ''' <summary>Writes a persistent table to its file. Tables that are not persistent are not written.</summary>
    Public Sub WritePersistentSettings()
      If Not m_persistent Then Return
      ' Creating the folder is needed before the first write and does nothing when the folder
      ' exists.
      Directory.CreateDirectory(SettingsFolder)
      Dim archive As New GH_Archive()
      Write(archive.GetRootNode)
      archive.WriteToFile(FilePath, True, False)
    End Sub

    Public Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The layout is Count followed by Key and Value entries at indices 0 to Count-1. Read
      ' depends on exactly this layout.
      writer.SetInt32("Count", m_values.Count)
      Dim i As Integer = 0
      For Each pair As KeyValuePair(Of String, String) In m_values
        writer.SetString("Key", i, pair.Key)
        writer.SetString("Value", i, pair.Value)
        i += 1
      Next
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean
      ' Reading replaces the whole table rather than merging into it.
      m_values.Clear()
      Dim count As Integer = reader.GetInt32("Count")
      For i As Integer = 0 To count - 1
        ' If the archive holds the same key twice, the later value wins.
        m_values(reader.GetString("Key", i)) = reader.GetString("Value", i)
      Next
      Return True
    End Function
#End Region
  End Class
End Namespace
