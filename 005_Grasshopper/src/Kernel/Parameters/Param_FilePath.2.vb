' Holds file and folder paths as persistent strings that are set through context-menu dialogs,
' since both prompt overrides cancel at once. Each menu handler opens an Eto dialog fed by the
' FileFilter property, and on OK it records undo, replaces the persistent data, raises a change
' and expires the solution. When ExpireOnFileEvent is set, every collection of volatile data
' rebuilds watchers for the paths that exist; the first file event drops all watchers and starts a
' new solution, and that solution's collection creates them again. Write and Read store the flag
' and the filter, with defaults used when a file lacks them.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

Imports System.Collections.ObjectModel

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_FilePath
    Inherits GH_PersistentParam(Of Types.GH_String)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文件路径", "Path", "包含一组文件路径", "参数", "初始"))
      ' Starts with an all-files filter, the same text AllFilesFilter returns.
      FileFilter = "所有文件|*.*"
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_String
      Return New Types.GH_String()
    End Function

    '''<summary>
    '''String override for parameters holding file paths.
    '''</summary>
    '''<param name="data">Object to be casted to GH_String.</param>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_String
      ' Only raw String values are wrapped; anything else returns Nothing.
      If TypeOf data Is String Then
        Return New Types.GH_String((DirectCast(data, String)))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_String) As GH_GetterResult
      ' Both prompts cancel immediately, because paths are chosen through the menu dialogs.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of Types.GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "File Filters"

#Region "Properties"

    ''' <summary>
    ''' Alternating name and pattern parts separated by "|", with several patterns in one part
    ''' separated by ";", as parsed by AddFileFilters. Read overwrites it.
    ''' </summary>
    Public Property FileFilter As String

    ''' <summary>
    ''' Gets a file filter string that represents all files
    ''' </summary>
    Public Shared ReadOnly Property AllFilesFilter As String
      Get
        Return "所有文件|*.*"
      End Get
    End Property

#End Region

#Region "Private Methods"

    ' this is the format that the eto file dialogs use
    Private Sub AddFileFilters(filters As Collection(Of Eto.Forms.FileFilter))
      ' Trimming the final "|" stops Split from producing an empty last part, and parts are then
      ' read in name/pattern pairs. For example, "Text|*.txt;*.csv|" splits into two parts and
      ' gives one filter, Text, with ".txt" and ".csv". With an odd count the last name has no
      ' patterns, and the loop bound Count-2 drops it.
      Dim parts As String() = FileFilter.TrimEnd("|"c).Split("|"c)
      For i As Integer = 0 To parts.Count - 2 Step 2
        Dim name As String = parts(i)
        Dim typeList As New List(Of String)
        Dim typeparts As String() = parts(i + 1).Split(";"c)
        For j = 0 To typeparts.Count - 1
          Dim type = typeparts(j)
          ' Empty patterns from ";;" or a trailing ";" are skipped, and a leading "*" is removed,
          ' so "*.*" becomes ".*".
          If type.Length = 0 Then Continue For
          If type(0) = "*"c Then type = type.Substring(1)
          typeList.Add(type)
        Next
        filters.Add(New Eto.Forms.FileFilter(name, typeList.ToArray()))
      Next
    End Sub

#End Region

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' OR-ed flags put the parameter in the tertiary section, inside a dropdown.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property

#Region "Menu"

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      ' The extra items are added only for floating and input parameters, so output parameters get
      ' just the base menu.
      If Me.Kind = GH_ParamKind.floating OrElse Me.Kind = GH_ParamKind.input Then
        Dim item As ToolStripMenuItem
        ' The checked state mirrors ExpireOnFileEvent, and clicking the item toggles that flag.
        item = GH_DocumentObject.Menu_AppendItem(menu, "同步", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, Me.ExpireOnFileEvent)
        item.ToolTipText = "若勾选，当磁盘上的文件发生更改时，该参数将触发更新。"
        ' Moves the new item next to existing items that have the given labels.
        GH_DocumentObject.Menu_MoveItem(item, {"简化", "嫁接"})
        item = Menu_CustomSingleNewValueItem()
        ' Enabled only when no sources are connected; the same rule applies to the directory item.
        item.Enabled = (Me.SourceCount = 0)
        menu.Items.Add(item)
        GH_DocumentObject.Menu_MoveItem(item, {"选择一个现有文件"})
        item = Menu_CustomSingleDirectoryItem()
        item.Enabled = (Me.SourceCount = 0)
        menu.Items.Add(item)
        GH_DocumentObject.Menu_MoveItem(item, {"选择多个现有文件"})
      End If
    End Sub
    Private Sub Menu_SynchronizeClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before the toggle, so undoing restores the previous flag.
      Me.RecordUndoEvent("Synchronize Files")
      Me.ExpireOnFileEvent = Not Me.ExpireOnFileEvent
      If Me.Attributes IsNot Nothing Then
        ' The layout is expired because StateTags depends on the flag, so the drawn tags change
        ' when it is toggled.
        Me.Attributes.GetTopLevel.ExpireLayout()
        Instances.InvalidateCanvas()
      End If
      Me.OnObjectChanged(GH_ObjectEventType.Options)
    End Sub

#Region "Single File New"

    ''' <summary>
    ''' Replaces the base single-value item with one that opens an existing-file dialog.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择一个现有文件", Nothing, AddressOf Menu_SingleExistingItemClicked)
    End Function

    ''' <summary>
    ''' Not an override; AppendAdditionalMenuItems adds this item itself.
    ''' </summary>
    Protected Function Menu_CustomSingleNewValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择新的文件位置", Nothing, AddressOf Menu_SingleNewItemClicked)
    End Function

#End Region

#Region "Multiple Files"

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择多个现有文件", Nothing, AddressOf Menu_MultipleItemClicked)
    End Function

#End Region

#Region "Single File Directory"

    Protected Function Menu_CustomSingleDirectoryItem() As ToolStripMenuItem
      Return New ToolStripMenuItem("选择一个文件目录", Nothing, AddressOf Menu_SingleDirectoryClicked)
    End Function

#End Region

    Private Sub Menu_SingleExistingItemClicked(sender As Object, e As EventArgs)
      Using w As New Eto.Forms.OpenFileDialog() With {
                .Title = "选择一个现有文件",
                .MultiSelect = False,
                .CheckFileExists = True
            }
        AddFileFilters(w.Filters)
        ' A cancelled dialog returns before any undo record or data change is made.
        If w.ShowDialog(Instances.EtoDocumentEditor) <> Eto.Forms.DialogResult.Ok Then Return

        ' Undo is recorded before Clear, so the old values can be restored, and the chosen file
        ' then replaces all stored values.
        Me.RecordPersistentDataEvent("选择一个现有文件")
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New Types.GH_String(w.FileName))

        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End Using
    End Sub
    Private Sub Menu_SingleNewItemClicked(sender As Object, e As EventArgs)
      Using w As New Eto.Forms.SaveFileDialog() With {
                .Title = "选择新的文件位置",
                .CheckFileExists = False
            }
        AddFileFilters(w.Filters)

        If w.ShowDialog(Instances.EtoDocumentEditor) <> Eto.Forms.DialogResult.Ok Then Return

        Me.RecordPersistentDataEvent("选择新的文件位置")
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New Types.GH_String(w.FileName))

        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End Using
    End Sub
    Private Sub Menu_MultipleItemClicked(sender As Object, e As EventArgs)
      Using w As New Eto.Forms.OpenFileDialog() With {
                .Title = "选择多个现有文件",
                .MultiSelect = True
            }
        AddFileFilters(w.Filters)

        If w.ShowDialog(Instances.EtoDocumentEditor) <> Eto.Forms.DialogResult.Ok Then Return

        Me.RecordPersistentDataEvent("选择多个现有文件")
        Me.PersistentData.Clear()
        ' Every selected file becomes its own item, in the order the dialog returns them.
        For Each filename In w.Filenames
          Me.PersistentData.Append(New Types.GH_String(filename))
        Next

        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End Using
    End Sub
    Private Sub Menu_SingleDirectoryClicked(sender As Object, e As EventArgs)

      Using w As New Eto.Forms.SelectFolderDialog() With {
                .Title = "选择一个文件目录"
            }
        ' With exactly one stored path, the dialog opens in that path's parent folder; for
        ' example, a stored "C:\a\b.txt" opens at "C:\a". With zero or several paths the dialog's
        ' own default is used.
        If Me.PersistentDataCount = 1 Then
          For Each item As Types.GH_String In Me.PersistentData.NonNulls
            If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Value) Then
              w.Directory = Path.GetDirectoryName(item.Value)
              Exit For
            End If
          Next
        End If

        If w.ShowDialog(Instances.EtoDocumentEditor) <> Eto.Forms.DialogResult.Ok Then Return

        Me.RecordPersistentDataEvent("选择一个文件目录")
        Me.PersistentData.Clear()
        ' Ensures a trailing separator, so "C:\a" is stored as "C:\a\" and a path that already
        ' ends with one is kept as it is.
        Me.PersistentData.Append(New Types.GH_String(If(w.Directory.EndsWith(String.Format("{0}", Path.DirectorySeparatorChar)), w.Directory, String.Concat(w.Directory, Path.DirectorySeparatorChar))))

        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End Using
    End Sub

#End Region

    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim tags = MyBase.StateTags
        ' Adds the synchronize tag only while file watching is on.
        If Me.ExpireOnFileEvent Then tags.Add(New GH_StateTag_Synchronize())
        Return tags
      End Get
    End Property

    ''' <summary>
    ''' Defaults to False; Write and Read store it, and it decides whether watchers are built.
    ''' </summary>
    Public Property ExpireOnFileEvent As Boolean

    ''' <summary>
    ''' Dispose of all file watchers and clear the list
    ''' </summary>
    Private Sub DestroyFileWatchers()
      ' Each watcher is disposed before the list is cleared, so none that were dropped keep firing
      ' events.
      For Each watcher In m_watchers
        watcher.Dispose()
      Next

      m_watchers.Clear()
    End Sub

    Private m_watchers As New List(Of GH_FileWatcher)

    Protected Overrides Sub OnVolatileDataCollected()
      ' Old watchers are removed before the base collects new data, so the watchers always match
      ' the freshly collected paths.
      DestroyFileWatchers()
      MyBase.OnVolatileDataCollected()

      If Me.ExpireOnFileEvent Then
        'if there is a file, create a file watcher 
        For Each item As Types.GH_String In m_data.AllData(True)
          If String.IsNullOrWhiteSpace(item.Value) Then Continue For

          If File.Exists(item.Value) Then
            Dim watcher = GH_FileWatcher.CreateFileWatcher(item.Value, GH_FileWatcherEvents.All, New GH_FileWatcher.FileChangedSimple(AddressOf FileEventHandler))
            m_watchers.Add(watcher)
          End If
        Next
      End If
    End Sub

    Private Sub FileEventHandler(filename As String)
      ' All watchers are dropped on the first event and come back only when volatile data is
      ' collected again, so a burst of events from one change produces one new solution.
      DestroyFileWatchers()
      If Not Me.ExpireOnFileEvent Then Return

      ' Marks this object expired without starting a solution, then asks the owning document, if
      ' there is one, to run a new solution.
      ExpireSolution(False)

      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then doc.NewSolution(False)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The key names must match the ones Read checks.
      writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
      writer.SetString("FileFilter", FileFilter)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Defaults are set before reading, so files without these keys load with the all-files
      ' filter and watching off.
      FileFilter = AllFilesFilter
      Me.ExpireOnFileEvent = False

      If reader.ItemExists("ExpireOnFileEvent") Then
        Me.ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
      End If
      If reader.ItemExists("FileFilter") Then
        FileFilter = reader.GetString("FileFilter")
      End If
      ' The base then reads the rest of the parameter's state.
      Return MyBase.Read(reader)
    End Function

  End Class
End Namespace
