' ScriptSource holds a script component's main code, additional code and list of referenced
' assembly paths, and it saves them to and loads them from a Grasshopper archive, orders them,
' hashes them and copies them. When an archive is read, any reference whose file no longer exists
' is looked for by file name. The search goes down through candidate folders, then up to three
' parent levels above each, and finally asks the user through a dialog. Candidate folders come
' from a shared list of folders where earlier lookups succeeded, the archive's folder, open
' document paths and the desktop. Every successful folder is added to that shared list, so later
' lookups check it first.
Imports System.IO
Imports Grasshopper.Kernel.Special
Imports Grasshopper
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports GH_IO.Serialization

Public Class ScriptSource
  Implements GH_IO.GH_ISerializable, IComparable(Of ScriptSource)

  Public ScriptCode As String
  Public AdditionalCode As String
  Public References As New List(Of String)

#Region "[I/O] Serialization"

  Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    ' Null or empty code writes no item, and Read then turns the missing item back into an empty
    ' string.
    If Not String.IsNullOrEmpty(ScriptCode) Then writer.SetString("ScriptSource", ScriptCode)
    If Not String.IsNullOrEmpty(AdditionalCode) Then writer.SetString("AdditionalSource", AdditionalCode)
    ' The count is written even when it is zero, because Read only restores and repairs references
    ' when this item exists.
    writer.SetInt32("ReferenceCount", References.Count)
    For i As Integer = 0 To References.Count - 1
      writer.SetString("Reference", i, References(i))
    Next
    Return True
  End Function

  Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read

    If (reader.ItemExists("ScriptSource")) Then
      ScriptCode = reader.GetString("ScriptSource")
    ElseIf (reader.ChunkExists("UserCode")) Then
      ' Without a ScriptSource item, the code comes from the Source item inside a UserCode chunk.
      ScriptCode = reader.FindChunk("UserCode").GetString("Source")
    Else
      ScriptCode = String.Empty
    End If

    If (reader.ItemExists("AdditionalSource")) Then
      AdditionalCode = reader.GetString("AdditionalSource")
    Else
      AdditionalCode = String.Empty
    End If

    ' Clearing first makes reading into an existing instance replace its references instead of
    ' appending to them.
    References.Clear()
    If reader.ItemExists("ReferenceCount") Then
      Dim refCount As Integer = reader.GetInt32("ReferenceCount")
      For i As Integer = 0 To refCount - 1
        References.Add(reader.GetString("Reference", i))
      Next

      Dim seeds As New List(Of String)
      ' The archive's own folder is a search seed only for file-backed archives, and a path that
      ' cannot be split just leaves the seeds empty.
      If (reader.Archive.IsPath) Then
        Try
          seeds.Add(System.IO.Path.GetDirectoryName(reader.Archive.Path))
        Catch ex As Exception
        End Try
      End If
      FixBrokenReferences(seeds)
    End If
    Return True
  End Function
#End Region

  ''' <summary>
  ''' Nothing sorts before any string, and the fields are compared in order: code, additional code,
  ''' reference count, then each reference. For example, ["a"] against ["a","b"] gives -1 from the
  ''' counts alone, and other must not be Nothing.
  ''' </summary>
  Public Function CompareTo(ByVal other As ScriptSource) As Integer Implements IComparable(Of ScriptSource).CompareTo
    ' Check User Script
    If ScriptCode Is Nothing Then
      If other.ScriptCode IsNot Nothing Then Return -1
    Else
      If other.ScriptCode Is Nothing Then Return 1
      Dim temp As Integer = ScriptCode.CompareTo(other.ScriptCode)
      If (temp <> 0) Then Return temp
    End If

    ' Check Optional Additional Code
    If AdditionalCode Is Nothing Then
      If other.AdditionalCode IsNot Nothing Then Return -1
    Else
      If other.AdditionalCode Is Nothing Then Return 1
      Dim temp As Integer = AdditionalCode.CompareTo(other.AdditionalCode)
      If (temp <> 0) Then Return temp
    End If

    ' Check References
    If (References.Count > other.References.Count) Then Return 1
    If (References.Count < other.References.Count) Then Return -1
    For i As Integer = 0 To References.Count - 1
      Dim temp As Integer = References(i).CompareTo(other.References(i))
      If (temp <> 0) Then Return temp
    Next

    Return 0
  End Function

  ''' <summary>
  ''' Writes what decides the compiled assembly (the code, the additional code and the
  ''' references) for the component's source hash.
  ''' </summary>
  Public Sub WriteHashData(ByVal writer As BinaryWriter)
    ' Nulls are written as empty strings, so null and empty hash the same, and the count is
    ' written before the list so that list boundaries are part of the data.
    writer.Write(If(ScriptCode, String.Empty))
    writer.Write(If(AdditionalCode, String.Empty))
    writer.Write(References.Count)
    For Each ref As String In References
      writer.Write(If(ref, String.Empty))
    Next
  End Sub

  ''' <summary>
  ''' The copy gets its own References list, so adding or removing references on one instance does
  ''' not affect the other.
  ''' </summary>
  Public Function Duplicate() As ScriptSource
    Dim sd As New ScriptSource
    sd.ScriptCode = ScriptCode
    sd.AdditionalCode = AdditionalCode
    sd.References.AddRange(References)
    Return sd
  End Function

  Public Sub FixBrokenReferences(ByVal seeds As IEnumerable(Of String))
    ' Folders are collected only when the first missing reference is met, so no folder or document
    ' lookups happen if every file exists.
    Dim folders As List(Of String) = Nothing
    For i As Integer = 0 To References.Count - 1
      If (Not File.Exists(References(i))) Then
        Try
          If (folders Is Nothing) Then folders = CollectSeedFolders(seeds)
          References(i) = FixReference(References(i), folders)
        Catch ex As Exception
        End Try
      End If
    Next
  End Sub

  Private Function FixReference(ByVal ref As String, ByVal seeds As IEnumerable(Of String)) As String
    Dim path As String = System.IO.Path.GetDirectoryName(ref)
    Dim file_name As String = System.IO.Path.GetFileName(ref)

    ' Only the file name is matched, and every downward search runs before any upward one. The
    ' visited table is shared by both passes, so a folder is scanned at most once per reference.
    Dim lookup As New SortedDictionary(Of String, Boolean)
    For Each seed As String In seeds
      Dim maybe As String = DownwardsFolderSearch(seed, file_name, lookup)
      If (maybe IsNot Nothing) Then Return maybe
    Next
    For Each seed As String In seeds
      Dim maybe As String = UpwardsFolderSearch(seed, file_name, 3, lookup)
      If (maybe IsNot Nothing) Then Return maybe
    Next

    'If everything fails, ask the user to fix it.
    Using fixform As New BrokenReferenceForm
    fixform.SetupReferenceBrowser(ref)
    ' If the dialog is cancelled, the original path comes back unchanged. If it is confirmed, the
    ' chosen file's folder is remembered in upper case so that it comes first for later
    ' references.
    If (fixform.ShowDialog() = Windows.Forms.DialogResult.OK) Then
      Dim choice As String = fixform.NewPathBox.Path
      Dim folder As String = System.IO.Path.GetDirectoryName(choice).ToUpperInvariant
      If (m_map Is Nothing) Then m_map = New List(Of String)
      If Not m_map.Contains(folder) Then
        m_map.Add(folder)
      End If
      Return choice
    Else
      Return ref
    End If
    End Using
  End Function

#Region "[Folder Search]"
  ''' <summary>
  ''' Shared by all instances, this list holds upper-case folders where a reference was found, and
  ''' it only grows.
  ''' </summary>
  Private Shared m_map As List(Of String)
  Private Function CollectSeedFolders(ByVal initialSeeds As IEnumerable(Of String)) As List(Of String)

    Dim list As New List(Of String)
    If (m_map IsNot Nothing) Then list.AddRange(m_map)

    If (initialSeeds IsNot Nothing) Then
      For Each initialSeed As String In initialSeeds
        ' Upper-casing makes the duplicate check with Contains ignore case.
        If Not list.Contains(initialSeed.ToUpperInvariant) Then list.Add(initialSeed.ToUpperInvariant)
      Next
    End If

    For i As Integer = 0 To Grasshopper.GH_InstanceServer.DocumentServer.DocumentCount - 1
      Try
        Dim tempPath As String = Grasshopper.GH_InstanceServer.DocumentServer.Document(i).FilePath.ToUpperInvariant
        If tempPath.Length = 0 Then Continue For
        If Not list.Contains(tempPath) Then list.Add(tempPath)
      Catch ex As Exception
      End Try
    Next

    Dim desktopPath As String = My.Computer.FileSystem.SpecialDirectories.Desktop.ToUpperInvariant
    If Not list.Contains(desktopPath) Then list.Add(desktopPath)
    Return list
  End Function

  ''' <summary>
  ''' The search is depth-first. It returns the first match in a folder and only descends into
  ''' subfolders when the folder itself has none. Unreadable folders are skipped, and the upper-case
  ''' visited table stops repeats.
  ''' </summary>
  Private Function DownwardsFolderSearch(ByVal folder As String, ByVal file As String, ByVal table As SortedDictionary(Of String, Boolean)) As String
    If (table.ContainsKey(folder.ToUpperInvariant)) Then Return Nothing
    table.Add(folder.ToUpperInvariant, True)

    Try
      Dim files() As String = System.IO.Directory.GetFiles(folder, file, IO.SearchOption.TopDirectoryOnly)
      If (files IsNot Nothing) Then
        If files.Length > 0 Then
          If (m_map Is Nothing) Then m_map = New List(Of String)
          If Not m_map.Contains(folder.ToUpperInvariant) Then
            m_map.Add(folder.ToUpperInvariant)
          End If
          Return files(0)
        End If
      End If
    Catch ex As Exception
    End Try

    Try
      Dim folders() As String = System.IO.Directory.GetDirectories(folder)
      If (folders IsNot Nothing) Then
        If folders.Length > 0 Then
          For Each dir As String In folders
            Dim maybe As String = DownwardsFolderSearch(dir, file, table)
            If (maybe IsNot Nothing) Then Return maybe
          Next
        End If
      End If
    Catch ex As Exception
    End Try

    Return Nothing
  End Function

  Private Function UpwardsFolderSearch(ByVal folder As String, ByVal file As String, ByVal depth As Integer, ByVal table As SortedDictionary(Of String, Boolean)) As String
    If (depth <= 0) Then Return Nothing

    Try
      ' With depth 3 and the seed C:\A\B\C\D, the whole subtrees of C:\A\B\C, C:\A\B and C:\A are
      ' searched in turn. Trimming the separator keeps a trailing slash from making GetParent
      ' return the same folder, and at a drive root GetParent gives Nothing, so the exception ends
      ' the search.
      Dim parent_folder As IO.DirectoryInfo = IO.Directory.GetParent(folder.TrimEnd(Path.DirectorySeparatorChar))
      Dim maybe As String = DownwardsFolderSearch(parent_folder.FullName, file, table)
      If (maybe IsNot Nothing) Then Return maybe
      Return UpwardsFolderSearch(parent_folder.FullName, file, depth - 1, table)
    Catch ex As Exception
    End Try

    Return Nothing
  End Function
#End Region

End Class
