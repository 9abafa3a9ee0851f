' Implements a persistent parameter of text values holding file or folder paths. The default
' prompts always cancel, so values are set through file and folder dialogs instead. Each dialog
' handler follows the same sequence: record an undo event, replace the persistent data, raise a
' change notification and expire the solution. When Synchronise is on, every data collection
' rebuilds a set of file watchers, and a watcher event tears them down and starts a new document
' solution. The option and the dialog filter are written alongside the base data and restored on
' read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System

Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports My.Resources

Namespace Grasshopper.Kernel.Parameters
    Public Class Param_FilePath
        Inherits GH_PersistentParam(Of GH_String)

        ''' <summary>
        ''' Initializes a new instance of the class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("File Path", "Path", "Contains a collection of file paths", "Params", "Primitive"))

        End Sub

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      ' Only plain strings are wrapped directly; any other input returns Nothing from this method.
      If TypeOf data Is String Then
        Return New GH_String(CStr(data))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      ' Prompting is not supported; values come from the dialog menu items appended in
      ' AppendAdditionalMenuItems.
      Return GH_GetterResult.cancel

    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Property FileFilter As String
      Set(value As String)
        _FileFilter = value
      End Set
      Get
        Return _FileFilter
      End Get
    End Property
    ''' <summary>
    ''' Dialog filter in description|pattern form; the default lets any file be picked.
    ''' </summary>
    Private _FileFilter As String = "All files|*.*"

    Public Shared ReadOnly Property AllFilesFilter As String
      Get
        Return "All Files|*.*"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property


    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The last argument sets the checked state, so the item shows whether file synchronisation
      ' is currently on.
      Dim item = Menu_AppendItem(menu, "Synchronise", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
      item.ToolTipText = "When checked, this parameter triggers an update when the file(s) on the disk change."
      ' Repositions the new item relative to the existing Simplify and Graft entries of the base
      ' menu.
      Menu_MoveItem(item, "Simplify", "Graft")
      Dim subitem = Menu_CustomSingleNewValueItem()
      menu.Items.Add(subitem)
      ' Places the save-style picker next to the single existing-file picker.
      Menu_MoveItem(subitem, PickOneOldFile)
      Dim subitem2 = Menu_CustomSingleDirectoryItem()
      menu.Items.Add(subitem2)
      ' Places the folder picker next to the multiple-file picker.
      Menu_MoveItem(subitem2, PickMultipleOldFiles)
    End Sub

    Private Sub Menu_SynchronizeClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before toggling, so undoing restores the previous setting.
      RecordUndoEvent("Synchronise Files")
      ExpireOnFileEvent = Not ExpireOnFileEvent
      If Attributes IsNot Nothing Then
        ' Layout is expired because the state tags, and so the drawn attributes, depend on this
        ' flag.
        Attributes.GetTopLevel.ExpireLayout()
        Instances.InvalidateCanvas()
      End If
    End Sub


    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneOldFile, Nothing, Sub(s, e) Menu_SingleExistingItemClicked(s, e))
    End Function

    Protected Function Menu_CustomSingleNewValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneNewFile, Nothing, Sub(s, e) Menu_SingleNewItemClicked(s, e))
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickMultipleOldFiles, Nothing, Sub(s, e) Menu_MultipleItemClicked(s, e))
    End Function

    Protected Function Menu_CustomSingleDirectoryItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneDirectory, Nothing, Sub(s, e) Menu_SingleDirectoryClicked(s, e))
    End Function

    Private Sub Menu_SingleExistingItemClicked(sender As Object, e As EventArgs)

      Dim dialog As New OpenFileDialog
      dialog.Multiselect = False
      dialog.Title = PickOneOldFile
      dialog.Filter = FileFilter
      ' With the existence check off, a typed name that is not on disk is still accepted as the
      ' path.
      dialog.CheckFileExists = False

      Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        ' Recorded before the data is cleared, so the undo event captures the old values.
        Call RecordPersistentDataEvent(PickOneOldFile)

        PersistentData.Clear()
        PersistentData.Append(New GH_String(dialog.FileName))
        Call OnObjectChanged(GH_ObjectEventType.PersistentData)

        ' True requests an immediate recompute once the new value is stored.
        Call ExpireSolution(True)
      End If

    End Sub

    Private Sub Menu_SingleNewItemClicked(sender As Object, e As EventArgs)

      ' A save dialog lets the user name a file that does not exist yet.
      Dim dialog As New SaveFileDialog()
      dialog.Filter = FileFilter
      dialog.Title = PickOneNewFile
      dialog.CheckFileExists = False


      Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        Call RecordPersistentDataEvent(PickOneNewFile)

        PersistentData.Clear()
        PersistentData.Append(New GH_String(dialog.FileName))
        Call OnObjectChanged(GH_ObjectEventType.PersistentData)

        Call ExpireSolution(True)
      End If

    End Sub

    Private Sub Menu_MultipleItemClicked(sender As Object, e As EventArgs)

      Dim dialog As OpenFileDialog = New OpenFileDialog()
      dialog.Multiselect = True
      dialog.Filter = FileFilter
      dialog.Title = PickMultipleOldFiles

      Dim result As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
      If (result = DialogResult.OK) Then
        Call RecordPersistentDataEvent(PickMultipleOldFiles)

        PersistentData.Clear()
        ' Each selected file becomes a separate item, in the order the dialog reports them.
        For Each name As String In dialog.FileNames
          PersistentData.Append(New GH_String(name))
        Next
        Call OnObjectChanged(GH_ObjectEventType.PersistentData)

        Call ExpireSolution(True)
      End If

    End Sub

    Private Sub Menu_SingleDirectoryClicked(sender As Object, e As EventArgs)
      Dim fbd = New FolderBrowserDialog
      fbd.ShowNewFolderButton = True
      fbd.Description = PickOneDirectory

      ' The dialog opens at the stored path's folder only when exactly one path is stored; for
      ' example, a stored "C:\Data\a.txt" preselects "C:\Data".
      If PersistentDataCount = 1 Then
        For Each path As GH_String In PersistentData.NonNulls
          If path IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(path.Value) Then
            fbd.SelectedPath = System.IO.Path.GetDirectoryName(path.Value)
            Exit For
          End If
        Next
      End If

      Dim result As DialogResult = fbd.ShowDialog(Instances.DocumentEditor)
      If (result = DialogResult.OK) Then
        Call RecordPersistentDataEvent(PickOneDirectory)

        PersistentData.Clear()
        ' A trailing separator is appended, so choosing "C:\Data" stores "C:\Data\".
        Dim folder = fbd.SelectedPath & System.IO.Path.DirectorySeparatorChar
        PersistentData.Append(New GH_String(folder))
        Call OnObjectChanged(GH_ObjectEventType.PersistentData)

        Call ExpireSolution(True)
      End If
    End Sub


    Public Overrides ReadOnly Property StateTags As GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        ' The synchronise tag is added only while the option is on; the base tags are kept.
        If ExpireOnFileEvent Then tags.Add(New GH_StateTag_Synchronize())
        Return tags
      End Get
    End Property


    ''' <summary>
    ''' When True, collected paths are watched on disk, and a file change triggers a new solution.
    ''' </summary>
    Public Property ExpireOnFileEvent As Boolean

    Private m_watchers As New List(Of GH_FileWatcher)
    Private Sub DestroyFileWatchers()
      For Each watch As GH_FileWatcher In m_watchers
        watch.Dispose()
      Next
      m_watchers.Clear()
    End Sub
    Protected Overrides Sub OnVolatileDataCollected()

      ' Old watchers are disposed first, so each collection leaves one watcher per qualifying path
      ' instead of piling them up.
      DestroyFileWatchers()
      MyBase.OnVolatileDataCollected()

      If (Me.ExpireOnFileEvent) Then
        For Each path As GH_String In m_data.AllData(True)
          ' Blank paths and paths naming an existing directory get no watcher; every other path
          ' gets one, including a path not yet on disk.
          If Not String.IsNullOrWhiteSpace(path.Value) AndAlso
            Not Directory.Exists(path.Value) Then
            Dim watch As GH_FileWatcher = GH_FileWatcher.CreateFileWatcher(path.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)
            m_watchers.Add(watch)
          End If
        Next
      End If
    End Sub
    Private Sub FileEventHandler(filename As String)
      ' Watchers are destroyed before expiring, so further events from them do not queue more
      ' solutions; the next data collection recreates them.
      DestroyFileWatchers()
      ExpireSolution(False)
      ' If the parameter belongs to no document, it is expired but no new solution is started.
      Dim doc As GH_Document = OnPingDocument()
      If (doc IsNot Nothing) Then
        doc.NewSolution(False)
      End If
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Both settings are written before the base data, under the keys Read looks up.
      writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
      writer.SetString("FileFilter", FileFilter)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are reset first, so data lacking either key loads with all files allowed and
      ' synchronisation off.
      FileFilter = Param_FilePath.AllFilesFilter
      ExpireOnFileEvent = False
      If reader.ItemExists("ExpireOnFileEvent") Then
        ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
      End If
      If reader.ItemExists("FileFilter") Then
        FileFilter = reader.GetString("FileFilter")
      End If
      Return MyBase.Read(reader)
    End Function

  End Class
End Namespace
