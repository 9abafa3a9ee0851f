' Holds a list of file or directory paths as persistent strings that the user sets only through
' Eto file and folder dialogs opened from the context menu, because both getter prompts just
' cancel. Each dialog handler follows the same order: record an undo event, replace the persistent
' data, raise the change event and expire the solution. When ExpireOnFileEvent is on, every data
' collection rebuilds one file watcher per non-blank, non-directory path. The first file event
' tears all watchers down and starts a new solution, whose data collection creates fresh ones.
' FileFilter and the synchronise flag are written to and read back from the document.
Imports System.IO

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Defines a Grasshopper parameter that contains file paths.
''' </summary>
Public Class Param_FilePath
  Inherits GH_PersistentParam(Of GH_String)

  Private _FileFilter As String

#Region " Constructor "

  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_FilePath"/> class.
  ''' </summary>
  Public Sub New()
    MyBase.New(New GH_InstanceDescription("File Path", "Path", "Contains a collection of file paths", "Params", "Primitive"))

    ' The filter uses the "name|patterns" form that AddFileFilters splits into Eto filters.
    Me.FileFilter = "All files|*.*"
  End Sub

#End Region

#Region " UI Methods "
  Protected Overrides Function InstantiateT() As GH_String
    Return New GH_String()
  End Function

  ''' <summary>
  ''' Only a plain String is wrapped directly; any other input gives Nothing from this override.
  ''' </summary>
  Protected Overrides Function PreferredCast(data As Object) As GH_String
    If TypeOf data Is String Then
      Return New GH_String(DirectCast(data, String))
    End If

    Return Nothing
  End Function
  ''' <summary>
  ''' Both prompts cancel, so persistent paths are set through the dialog handlers in the menu
  ''' instead.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function
  Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

  ''' <summary>
  ''' Gets or sets the file open/save filter.
  ''' </summary>
  Public Property FileFilter As String
    Get
      Return _FileFilter
    End Get
    Set(ByVal value As String)
      _FileFilter = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the built-in 'All Files' file filter.
  ''' </summary>
  Public Shared ReadOnly Property AllFilesFilter As String
    Get
      Return "All Files|*.*"
    End Get
  End Property

  ''' <summary>
  ''' Adds the existing file filter to a Select File dialog, using the parameter's <see cref="FileFilter"/>.
  ''' </summary>
  Private Sub AddFileFilters(filters As Collections.ObjectModel.Collection(Of Eto.Forms.FileFilter))
    ' Entries alternate name and pattern list, so the loop steps by two and stops at Count-2; a
    ' trailing name with no pattern list is dropped. For example, "Images|*.png;*.jpg|All
    ' files|*.*" gives "Images" with ".png" and ".jpg", then "All files" with ".*".
    Dim list = FileFilter.Split("|"c)
    For i = 0 To list.Count - 2 Step 2
      Dim name = list(i)
      Dim exts As New List(Of String)
      ' Patterns in one list are separated by ';'. Empty pieces, as from "*.png;", are skipped,
      ' and a leading '*' is removed, so "*.png" is passed as ".png".
      For Each ex In list(i + 1).Split(";"c)
        If ex.Length = 0 Then Continue For
        If ex(0) = "*"C Then ex = ex.Substring(1)
        exts.Add(ex)
      Next
      filters.Add(New Eto.Forms.FileFilter(name, exts.ToArray))
    Next
  End Sub
#End Region

#Region "Attributes"

  ''' <summary>
  ''' Gets this parameter's exposure level will be exposed in.
  ''' The <see cref="GH_Exposure.dropdown"/> flag is used to ensure full set of dropdown additional menuitems when attached to a <see cref="GH_ValueList"/>.
  ''' </summary>
  ''' <value>Tertiary can be used for specific tasks.</value>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.tertiary Or GH_Exposure.dropdown  '<- The dropdown Exposure ensures full extended additional menuitems when attached to a ValueList
    End Get
  End Property

  ''' <summary>Gets the icon of this parameter.</summary>
  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Path_24x24
    End Get
  End Property

#End Region

#Region " Menu "

  ''' <summary>
  ''' Adds the synchronise and file selection menu items to the context menu.
  ''' </summary>
  Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
    MyBase.AppendAdditionalMenuItems(menu)

    ' The check mark shows the current ExpireOnFileEvent value.
    Dim synch As ToolStripMenuItem = Menu_AppendItem(menu, "Synchronise", New EventHandler(AddressOf Menu_SynchronizeClicked), My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
    synch.ToolTipText = "When checked, this parameter triggers an update when the file(s) on the disk change."
    Menu_MoveItem(synch, "Simplify", "Graft")

    ' Both extra items are placed in the menu relative to the base items whose labels match the
    ' constants below.
    Dim [single] As ToolStripMenuItem = Menu_CustomSingleNewValueItem()
    menu.Items.Add([single])
    Menu_MoveItem([single], PickOneOldFile)

    Dim dir As ToolStripMenuItem = Menu_CustomSingleDirectoryItem()
    menu.Items.Add(dir)
    Menu_MoveItem(dir, PickMultipleOldFiles)
  End Sub
  ''' <summary>
  ''' The undo event is recorded before the flag flips, so undo restores the previous state. The
  ''' layout is expired because StateTags depends on the flag. No watchers are created or removed
  ''' here: they appear at the next data collection, and watchers that outlive a switch-off are
  ''' discarded by FileEventHandler when they next fire.
  ''' </summary>
  Private Sub Menu_SynchronizeClicked(ByVal sender As Object, ByVal e As EventArgs)
    Me.RecordUndoEvent("Synchronise Files")
    ExpireOnFileEvent = Not ExpireOnFileEvent
    If Me.Attributes IsNot Nothing Then
      Me.Attributes.GetTopLevel.ExpireLayout()
      Instances.InvalidateCanvas()
    End If
  End Sub


  Protected Overrides Function Menu_CustomSingleValueItem() As Windows.Forms.ToolStripMenuItem
    Return New Windows.Forms.ToolStripMenuItem(PickOneOldFile, Nothing, AddressOf Menu_SingleExistingItemClicked)
  End Function

  Protected Function Menu_CustomSingleNewValueItem() As Windows.Forms.ToolStripMenuItem
    Return New Windows.Forms.ToolStripMenuItem(PickOneNewFile, Nothing, AddressOf Menu_SingleNewItemClicked)
  End Function

  Protected Overrides Function Menu_CustomMultiValueItem() As Windows.Forms.ToolStripMenuItem
    Return New Windows.Forms.ToolStripMenuItem(PickMultipleOldFiles, Nothing, AddressOf Menu_MultipleItemClicked)
  End Function

  Protected Function Menu_CustomSingleDirectoryItem() As Windows.Forms.ToolStripMenuItem
    Return New Windows.Forms.ToolStripMenuItem(PickOneDirectory, Nothing, AddressOf Menu_SingleDirectoryClicked)
  End Function

  ''' <summary>
  ''' Each label serves as menu text, dialog title and undo record name, and is also passed to
  ''' Menu_MoveItem as a reference label.
  ''' </summary>
  Private Const PickOneNewFile As String = "Select new file location"
  Private Const PickOneOldFile As String = "Select one existing file"
  Private Const PickMultipleOldFiles As String = "Select many existing files"
  Private Const PickOneDirectory As String = "Select a directory"

  Private Sub Menu_SingleExistingItemClicked(ByVal sender As System.Object, ByVal e As EventArgs)

    ' The undo record is taken before PersistentData.Clear so undo can bring back the old paths.
    ' Clear then Append replaces any previous list with exactly one path.
    Using fd = New Eto.Forms.OpenFileDialog() With {
      .Title = PickOneOldFile,
      .MultiSelect = False,
      .CheckFileExists = True
    }
    AddFileFilters(fd.Filters)
    Dim rc = fd.ShowDialog(Instances.EtoDocumentEditor)

    If rc = Eto.Forms.DialogResult.Ok Then
      RecordPersistentDataEvent(PickOneOldFile)
      PersistentData.Clear()
      PersistentData.Append(New GH_String(fd.FileName))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End If
    End Using
  End Sub

  Private Sub Menu_SingleNewItemClicked(ByVal sender As System.Object, ByVal e As EventArgs)

    ' CheckFileExists is False so the user can name a file that does not exist yet, such as an
    ' output target.
    Using sfd = New Eto.Forms.SaveFileDialog() With {
      .Title = PickOneNewFile,
      .CheckFileExists = False
    }
    AddFileFilters(sfd.Filters)
    Dim rc = sfd.ShowDialog(Instances.EtoDocumentEditor)
    If rc = Eto.Forms.DialogResult.Ok Then
      RecordPersistentDataEvent(PickOneNewFile)
      PersistentData.Clear()
      PersistentData.Append(New GH_String(sfd.FileName))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End If
    End Using
  End Sub

  Private Sub Menu_MultipleItemClicked(ByVal sender As System.Object, ByVal e As EventArgs)

    ' Each selected file becomes its own persistent item, in the order Filenames returns them.
    Using fd = New Eto.Forms.OpenFileDialog() With {
      .Title = PickMultipleOldFiles,
      .MultiSelect = True
    }
    AddFileFilters(fd.Filters)
    Dim rc = fd.ShowDialog(Instances.EtoDocumentEditor)

    If rc = Eto.Forms.DialogResult.Ok Then
      RecordPersistentDataEvent(PickMultipleOldFiles)
      PersistentData.Clear()
      For Each s In fd.Filenames
        PersistentData.Append(New GH_String(s))
      Next
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End If
    End Using
  End Sub

  Private Sub Menu_SingleDirectoryClicked(ByVal sender As System.Object, ByVal e As EventArgs)

    Using sfd = New Eto.Forms.SelectFolderDialog() With {
      .Title = PickOneDirectory
    }
    ' The folder dialog starts from the current path's folder only when there is exactly one
    ' persistent value. For example, "C:\data\a.csv" opens at "C:\data".
    If PersistentDataCount = 1 Then
      For Each s In PersistentData.NonNulls
        If s IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(s.Value) Then
          sfd.Directory = System.IO.Path.GetDirectoryName(s.Value)
          Exit For
        End If
      Next
    End If

    Dim rc = sfd.ShowDialog(Instances.EtoDocumentEditor)
    If rc = Eto.Forms.DialogResult.Ok Then
      RecordPersistentDataEvent(PickOneDirectory)
      PersistentData.Clear()
      ' A directory separator is appended, so on Windows "C:\data" is stored as "C:\data\".
      PersistentData.Append(New GH_String(sfd.Directory & Path.DirectorySeparatorChar))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End If
    End Using
  End Sub

#End Region

#Region " State Tags "
  ''' <summary>Adds a tag to display "synchronize" status in state tage list.</summary>
  ''' <returns>The state tag list (including all additions).</returns>
  ''' <seealso cref="GH_StateTag_Synchronize"/>
  ''' <seealso cref="ExpireOnFileEvent"/>
  Public Overrides ReadOnly Property StateTags As GH_StateTagList
    Get
      ' The synchronise tag is added only while ExpireOnFileEvent is set.
      Dim list = MyBase.StateTags
      If Me.ExpireOnFileEvent Then
        list.Add(New GH_StateTag_Synchronize)
      End If

      Return list
    End Get
  End Property
#End Region

#Region " File Watchers "
  ''' <summary>
  ''' Gets or sets whther the parameter should expire the solution when one of 
  ''' its file paths has been modified on disk. This feature is also exposed in the 
  ''' Menu -> Synchronise.
  ''' </summary>
  Public Property ExpireOnFileEvent As Boolean

  ''' <summary>
  ''' Watchers belong to this parameter and are disposed before each rebuild and on the first file
  ''' event.
  ''' </summary>
  Private m_watchers As New List(Of GH_FileWatcher)

  Private Sub DestroyFileWatchers()
    For Each w In m_watchers
      w.Dispose()
    Next
    m_watchers.Clear()
  End Sub
  ''' <summary>
  ''' Old watchers are destroyed before the base collects data, so paths no longer present stop
  ''' being watched. Blank strings and existing directories get no watcher, and nothing is created
  ''' while the flag is off.
  ''' </summary>
  Protected Overrides Sub OnVolatileDataCollected()
    DestroyFileWatchers()
    MyBase.OnVolatileDataCollected()

    If ExpireOnFileEvent Then

      For Each s As GH_String In m_data.AllData(True)
        If Not String.IsNullOrWhiteSpace(s.Value) AndAlso Not Directory.Exists(s.Value) Then
          Dim w = GH_FileWatcher.CreateFileWatcher(s.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)
          m_watchers.Add(w)
        End If
      Next
    End If
  End Sub
  ''' <summary>
  ''' All watchers are dropped first, so further disk changes go unreported until the new solution
  ''' collects data again and OnVolatileDataCollected recreates them. If synchronising was switched
  ''' off, this early return is where the leftover watchers end.
  ''' </summary>
  Private Sub FileEventHandler(filename As String)
    DestroyFileWatchers()
    If Not ExpireOnFileEvent Then Return
    ExpireSolution(False)
    Dim doc = OnPingDocument()
    If doc IsNot Nothing Then doc.NewSolution(False)
  End Sub
#End Region

#Region " Serialization "
  ''' <summary>
  ''' This fixed GUID identifies the parameter type in saved files.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
    End Get
  End Property

  ''' <summary>
  ''' Both values are written under fixed keys that Read looks for.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
    writer.SetString("FileFilter", FileFilter)

    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

    ' Defaults are set before reading, so a file without these keys ends up with the shared
    ' AllFilesFilter and synchronising off.
    FileFilter = Param_FilePath.AllFilesFilter

    ExpireOnFileEvent = False
    If reader.ItemExists("ExpireOnFileEvent") Then
      ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
    End If

    If reader.ItemExists("FileFilter") Then
      Me.FileFilter = reader.GetString("FileFilter")
    End If

    Return MyBase.Read(reader)
  End Function

#End Region


End Class
End Namespace
