' Holds file paths as persistent text and lets the parameter rerun the solution when one of those
' files changes on disk. Paths come only from an open-file dialog, not from typed prompts. The
' Synchronize menu item toggles ExpireOnFileEvent. After each data collection,
' OnVolatileDataCollected throws away the old watchers and, when the flag is on, makes one watcher
' per non-blank path. A file event removes every watcher, expires the parameter and starts a new
' solution, whose data collection builds the watchers again. The file filter and the flag are
' saved with the parameter.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_FilePath
    Inherits GH_PersistentParam(Of GH_String)

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the Param_FilePath class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文件路径", "Path", "包含一组文件路径", "Params", "Primitive"))
      ' Same value as AllFilesFilter, so a new parameter and one read without a stored filter both
      ' let the dialog show every file.
      FileFilter = "全部文件|*.*"
    End Sub


#End Region

    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function
    ''' <summary>
    ''' Only a System.String is wrapped into a GH_String; any other input gives Nothing from this
    ''' method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
      If TypeOf data Is String Then
        Return New GH_String(DirectCast(data, String))
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Both prompt overrides cancel at once; paths are set only through the dialog items made by
    ''' Menu_CustomSingleValueItem and Menu_CustomMultiValueItem.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Private _FileFilter As String
    Public Property FileFilter As String
      Get
        Return _FileFilter
      End Get
      Set(value As String)
        _FileFilter = value
      End Set
    End Property

    Public Shared ReadOnly Property AllFilesFilter() As String
      Get
        Return "全部文件|*.*"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The item's checked state is taken from ExpireOnFileEvent when the menu is built, so the
      ' tick shows the current setting.
      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "同步(&S)", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
      item.ToolTipText = "点选时，该参数内的数据将与磁盘上的文件保持最新"
      Menu_MoveItem(item, "简化(&Simplify)", "升枝(&Graft)")
    End Sub
    Private Sub Menu_SynchronizeClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before the flag flips, so undo brings back the previous setting.
      RecordUndoEvent("同步文件")
      ' Flipping the flag does not touch the watchers; they are made or dropped at the next
      ' OnVolatileDataCollected.
      ExpireOnFileEvent = Not ExpireOnFileEvent
      If Attributes IsNot Nothing Then
        ' StateTags depends on the flag, so the object's layout is expired and the canvas redrawn
        ' to show or hide the synchronize tag.
        Attributes.GetTopLevel.ExpireLayout()
        Instances.InvalidateCanvas()
      End If
    End Sub

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim item As ToolStripMenuItem = New ToolStripMenuItem("设置一个文件路径(&S)")
      AddHandler item.Click, AddressOf Menu_SingleItemClicked
      Return item
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim item As ToolStripMenuItem = New ToolStripMenuItem("设置多个文件路径(&S)")
      AddHandler item.Click, AddressOf Menu_MultipleItemClicked
      Return item
    End Function
    Private Sub Menu_SingleItemClicked(sender As Object, e As EventArgs)
      Dim dia As OpenFileDialog = New OpenFileDialog()
      dia.Multiselect = False
      dia.Filter = Me.FileFilter

      Dim rc As DialogResult = dia.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        ' Nothing changes on cancel; on OK the old data is recorded for undo before Clear replaces
        ' it with the one chosen path.
        RecordPersistentDataEvent("设置文件路径")
        PersistentData.Clear()
        PersistentData.Append(New GH_String(dia.FileName))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' Expiring with recompute makes the new path flow downstream straight away.
        ExpireSolution(True)
      End If
    End Sub
    Private Sub Menu_MultipleItemClicked(sender As Object, e As EventArgs)
      Dim dia As OpenFileDialog = New OpenFileDialog()
      dia.Multiselect = True
      dia.Filter = Me.FileFilter

      Dim rc As DialogResult = dia.ShowDialog(Instances.DocumentEditor)
      If rc = DialogResult.OK Then
        RecordPersistentDataEvent("设置多个文件路径")
        PersistentData.Clear()
        ' Each selected file becomes its own item in the persistent list, in the order the dialog
        ' returns them.
        For Each s As String In dia.FileNames
          PersistentData.Append(New GH_String(s))
        Next

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    Public Overrides ReadOnly Property StateTags() As Kernel.GH_StateTagList
      Get
        Dim tags As GH_StateTagList = MyBase.StateTags
        If ExpireOnFileEvent Then tags.Add(New GH_StateTag_Synchronize)
        Return tags
      End Get
    End Property

    Private _ExpireOnFileEvent As Boolean
    Public Property ExpireOnFileEvent() As Boolean
      Get
        Return _ExpireOnFileEvent
      End Get
      Set(value As Boolean)
        _ExpireOnFileEvent = value
      End Set
    End Property

    ''' <summary>
    ''' Watchers made for the current data, owned and disposed by this class; they last until the
    ''' next data collection or the first file event.
    ''' </summary>
    Private ReadOnly m_watchers As New List(Of GH_FileWatcher)
    Private Sub DestroyFileWatchers()
      For Each watcher As GH_FileWatcher In m_watchers
        watcher.Dispose()
        watcher = Nothing
      Next
      m_watchers.Clear()
    End Sub
    Protected Overrides Sub OnVolatileDataCollected()
      ' Old watchers go first, so watchers only ever match the freshly collected paths, and none
      ' remain once synchronization is off.
      Me.DestroyFileWatchers()
      MyBase.OnVolatileDataCollected()
      If ExpireOnFileEvent Then
        ' Paths from every branch are watched; blank paths are skipped since they name no file,
        ' and a repeated path gets one watcher per occurrence.
        For Each goo As GH_String In m_data.AllData(True)
          If Not String.IsNullOrWhiteSpace(goo.Value) Then
            Dim watcher As GH_FileWatcher = GH_FileWatcher.CreateFileWatcher(goo.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)
            m_watchers.Add(watcher)
          End If
        Next
      End If
    End Sub
    Private Sub FileEventHandler(filename As String)
      ' Watchers are removed before the solution restarts so the same change cannot fire again;
      ' the new solution's data collection rebuilds them.
      Me.DestroyFileWatchers()
      Me.ExpireSolution(False)
      Dim doc As GH_Document = OnPingDocument()
      ' With no owning document there is no solution to start, and the parameter simply stays
      ' expired.
      If doc IsNot Nothing Then doc.NewSolution(False)
    End Sub

#Region "IO"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Own settings are stored before the base data; Read copes with files where they are absent.
      writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
      writer.SetString("FileFilter", FileFilter)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first so an older file without these entries gives the all-files filter
      ' and no synchronization instead of leftover values.
      Me.FileFilter = Param_FilePath.AllFilesFilter
      Me.ExpireOnFileEvent = False
      If reader.ItemExists("ExpireOnFileEvent") Then Me.ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
      If reader.ItemExists("FileFilter") Then Me.FileFilter = reader.GetString("FileFilter")
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class

End Namespace
