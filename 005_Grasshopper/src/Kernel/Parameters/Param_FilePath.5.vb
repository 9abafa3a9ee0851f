' Stores file and folder paths as text values, picked through Windows Forms dialogs from the
' context menu. It can also recompute the document when a referenced file changes on disk. Each
' dialog handler records undo, replaces the persistent data with the chosen paths, raises a change
' event and expires the solution. While ExpireOnFileEvent is on, each data collection disposes the
' previous GH_FileWatcher set and builds a new one for the collected paths. A file event drops the
' watchers and starts a fresh solution, which builds them again. FileFilter and ExpireOnFileEvent
' are saved and loaded through Write and Read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_FilePath
    Inherits GH_PersistentParam(Of GH_String)

    #Region "Constructor"

    ' Create a new instance of the Param_FilePath class.
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文件路径", "文件路径", "包含文件路径的集合", "参数", "初始"))
      ' Default filter in the display|pattern form that the file dialogs take. Read replaces it
      ' with a saved filter when one exists.
      FileFilter = "All files|*.*"
    End Sub

    ' If a Path is the value of this parameter, simply return it.
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      If TypeOf data Is String Then
        Return New GH_String(DirectCast(data, String))
      End If
      Return Nothing
    End Function

    #End Region

    #Region "Input and Output"

    ''' <summary>
    ''' Typed prompting is declined here and in Prompt_Plural, so values come only from the dialog
    ''' menu items below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    #End Region

    #Region "File Filters"

    Public Property FileFilter As String

    Public Shared ReadOnly Property AllFilesFilter As String
      Get
        Return "All Files|*.*"
      End Get
    End Property

    #End Region

    #Region "Custom UI"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property

    ''' <summary>
    ''' Extends the base menu with the synchronise toggle, the new-file item and the directory item.
    ''' Each added item is then repositioned with Menu_MoveItem against existing entry labels. The
    ''' new-file item goes by the single-file entry built by Menu_CustomSingleValueItem. The
    ''' directory item goes by the multi-file entry built by Menu_CustomMultiValueItem.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      Dim m As ToolStripMenuItem

      ' The final argument shows the item checked while ExpireOnFileEvent is on.
      m = Menu_AppendItem(menu, "同步", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
      m.ToolTipText = "选中时，此参数会在磁盘上的文件更改时触发更新."
      Menu_MoveItem(m, "简化", "移植")

      Dim mnu_new As ToolStripMenuItem = Menu_CustomSingleNewValueItem()
      menu.Items.Add(mnu_new)
      Menu_MoveItem(mnu_new, "选择一个现有文件")

      Dim mnu_dir As ToolStripMenuItem = Menu_CustomSingleDirectoryItem()
      menu.Items.Add(mnu_dir)
      Menu_MoveItem(mnu_dir, "选择多个现有文件")
    End Sub

    Private Sub Menu_SynchronizeClicked(sender As Object, e As EventArgs)
      ' Undo is recorded before the toggle, so undoing restores the previous synchronise state.
      RecordUndoEvent("Synchronise Files")
      ExpireOnFileEvent = Not ExpireOnFileEvent
      ' The synchronise tag from StateTags appears or disappears with the flag, so the top-level
      ' layout is expired and the canvas redrawn. Without attributes there is nothing to redraw.
      If Not Attributes Is Nothing Then
        Attributes.GetTopLevel.ExpireLayout()
        Instances.InvalidateCanvas()
      End If
      ' A new solution rebuilds the watchers, or removes them when synchronising is off.
      ExpireSolution(True)
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择一个现有文件", Nothing, AddressOf Menu_SingleExistingItemClicked)
    End Function

    Protected Function Menu_CustomSingleNewValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择新文件位置", Nothing, AddressOf Menu_SingleNewItemClicked)
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择多个现有文件", Nothing, AddressOf Menu_MultipleItemClicked)
    End Function

    Protected Function Menu_CustomSingleDirectoryItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择一个目录", Nothing, AddressOf Menu_SingleDirectoryClicked)
    End Function


    Private Sub Menu_SingleExistingItemClicked(sender As Object, e As EventArgs)
      Dim dialog As OpenFileDialog = New OpenFileDialog()
      dialog.Multiselect = False
      dialog.Title = "选择一个现有文件"
      dialog.Filter = FileFilter
      ' Existence is not enforced, so a typed name for a file that is not there yet is accepted.
      dialog.CheckFileExists = False

      If dialog.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK Then Return

      ' Undo is recorded before the data is cleared. A cancelled dialog has already returned
      ' above, leaving both data and undo history untouched.
      RecordPersistentDataEvent("选择一个现有文件")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_String(dialog.FileName))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Sub Menu_SingleNewItemClicked(sender As Object, e As EventArgs)
      Dim dialog = New SaveFileDialog()
      dialog.Filter = Me.FileFilter
      dialog.Title = "选择新文件位置"
      dialog.CheckFileExists = False

      If dialog.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK Then Return

      RecordPersistentDataEvent("选择新文件位置")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_String(dialog.FileName))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Sub Menu_MultipleItemClicked(sender As Object, e As EventArgs)
      Dim dialog As OpenFileDialog = New OpenFileDialog()
      dialog.Multiselect = True
      dialog.Filter = FileFilter
      dialog.Title = "选择多个现有文件"

      If dialog.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK Then Return

      RecordPersistentDataEvent("选择多个现有文件")
      Me.PersistentData.Clear()
      ' Appends one text value per selected file, in the order the dialog returns them.
      For Each fnam In dialog.FileNames
        Me.PersistentData.Append(New GH_String(fnam))
      Next
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    Private Sub Menu_SingleDirectoryClicked(sender As Object, e As EventArgs)
      Dim dialog As FolderBrowserDialog = New FolderBrowserDialog()
      dialog.ShowNewFolderButton = True
      dialog.Description = "选择一个目录"

      Dim oldvalue As GH_String
      ' The dialog starts in a stored value's folder only when exactly one value is stored. A
      ' stored C:\work\a.txt opens at C:\work, and a stored C:\work\ also gives C:\work.
      If Me.PersistentDataCount = 1 Then
        For Each oldvalue In Me.PersistentData.NonNulls
          If oldvalue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(oldvalue.Value) Then
            dialog.SelectedPath = Path.GetDirectoryName(oldvalue.Value)
            Exit For
          End If
        Next
      End If

      If dialog.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK Then Return

      RecordPersistentDataEvent("选择一个目录")
      Me.PersistentData.Clear()
      ' The trailing separator marks the value as a folder, so picking C:\work stores C:\work\.
      ' OnVolatileDataCollected then skips it, because Directory.Exists is true for it.
      Me.PersistentData.Append(New GH_String(dialog.SelectedPath & Path.DirectorySeparatorChar))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    #End Region

    #Region "Synchronisation"

    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags

        ' The synchronise tag is present only while file watching is on.
        If (Me.ExpireOnFileEvent) Then
          tags.Add(New GH_StateTag_Synchronize())
        End If

        Return tags
      End Get
    End Property

    Public Property ExpireOnFileEvent As Boolean


    ''' <summary>
    ''' Watchers last only until the next data collection or file event. DestroyFileWatchers
    ''' disposes and clears them in both cases.
    ''' </summary>
    Private m_watchers As New List(Of GH_FileWatcher)

    Private Sub DestroyFileWatchers()
      For Each watch In m_watchers
        watch.Dispose()
      Next
      m_watchers.Clear()
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      ' Old watchers go first, so paths removed since the last collection no longer lead to new
      ' solutions.
      DestroyFileWatchers()

      MyBase.OnVolatileDataCollected()

      If Me.ExpireOnFileEvent Then
        For Each text As GH_String In m_data.AllData(True)
          ' Blank values and existing folders get no watcher. Any other path is watched for every
          ' event type, including a path whose file does not exist yet.
          If Not String.IsNullOrWhiteSpace(text.Value) AndAlso Not Directory.Exists(text.Value) Then
            Dim watch = GH_FileWatcher.CreateFileWatcher(text.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)
            Me.m_watchers.Add(watch)
          End If
        Next
      End If
    End Sub

    Private Sub FileEventHandler(filename As String)
      ' The current watcher set is discarded before expiring. The next solution collects data
      ' again, and OnVolatileDataCollected builds a new set.
      DestroyFileWatchers()
      ' Expires without recomputing, then asks the owning document for one new solution. Outside a
      ' document only the expiry happens.
      ExpireSolution(False)
      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then doc.NewSolution(False)
    End Sub

    #End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Both extra items are written before the base data, under the names that Read looks for.
      writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
      writer.SetString("FileFilter", FileFilter)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first. A file lacking either item then loads with all files allowed and
      ' synchronising off, rather than keeping this instance's earlier values.
      Me.FileFilter = AllFilesFilter
      Me.ExpireOnFileEvent = False

      If (reader.ItemExists("ExpireOnFileEvent")) Then
        Me.ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
      End If

      If (reader.ItemExists("FileFilter")) Then
        Me.FileFilter = reader.GetString("FileFilter")
      End If

      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
