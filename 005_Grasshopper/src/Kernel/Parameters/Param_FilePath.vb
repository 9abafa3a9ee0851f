' Defines a Grasshopper parameter that holds file and folder paths as GH_String values. Paths are
' set through open, save and folder dialogs in the context menu, while the model-picking prompts
' only report cancel. The FileFilter string, made of name|patterns pairs, is parsed into Eto
' filters for each file dialog. When ExpireOnFileEvent is on, each data collection rebuilds
' GH_FileWatcher objects for the paths that exist. A change on disk discards the watchers, expires
' the parameter and starts a new solution, whose collection creates fresh watchers. The flag and
' the filter are both saved and restored with the parameter.
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

Imports Rhino.Geometry

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_FilePath
    Inherits GH_PersistentParam(Of GH_String)

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("File Path", "Path", "Contains a collection of file paths", "Params", "Primitive"))
      ' The default filter accepts every file; it can be replaced with other name|patterns pairs.
      FileFilter = "All files|*.*"
    End Sub
#End Region

#Region "Menu append handling"
    Protected Overrides Function InstantiateT() As GH_String
      Return New GH_String()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_String
      Dim s = TryCast(data, String)
      If Not s Is Nothing Then
        Return New GH_String(s)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' There is no picking from the Rhino model: both prompts report cancel, and paths come from
    ''' the menu dialogs instead.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Menu Capture"
    Public Property FileFilter() As String

    ''' <summary>
    ''' Read uses this as its reset value; its capitalisation differs from the constructor's
    ''' default, which changes only the filter's display name.
    ''' </summary>
    Public Shared ReadOnly Property AllFilesFilter() As String
      Get
        Return "All Files|*.*"
      End Get
    End Property

    ''' <summary>
    ''' Reads FileFilter as alternating name and pattern-list entries, with patterns separated by
    ''' ';', and adds one Eto filter per pair. A leading '*' is stripped from each pattern, and
    ''' empty patterns are dropped.
    ''' </summary>
    Private Sub AddFileFilters(ByVal filters As System.Collections.ObjectModel.Collection(Of Eto.Forms.FileFilter))
      ' Trimming the trailing '|' avoids an empty final element. Example: "Images|*.png;*.jpg|"
      ' splits into "Images" and "*.png;*.jpg", giving one filter named Images with .png and .jpg.
      Dim split = FileFilter.TrimEnd("|"c).Split("|"c)
      ' Stepping by 2 up to Count-2 pairs each name with the element after it. With three elements
      ' only i=0 runs, so an unpaired trailing name is ignored.
      For i = 0 To split.Count() - 2 Step 2
        Dim name = split(i)
        Dim filters_list As New List(Of String)()
        Dim words = split(i + 1).Split(";"c)
        For j = 0 To words.Count() - 1
          Dim filter As String = words(j)
          If filter.Length = 0 Then
            Continue For
          End If

          If filter(0) = "*"c Then
            filter = filter.Substring(1)
          End If

          filters_list.Add(filter)
        Next j

        filters.Add(New Eto.Forms.FileFilter(name, filters_list.ToArray()))
      Next i
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Path_24x24
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The extra items are added only for floating or input parameters; other kinds get just the
      ' base menu.
      If Me.Kind = GH_ParamKind.floating OrElse Me.Kind = GH_ParamKind.input Then
        ' The Synchronize item is checked according to ExpireOnFileEvent and is repositioned using
        ' the Simplify and Graft items as anchors.
        Dim itm1 = Menu_AppendItem(menu, "Synchronize", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
        itm1.ToolTipText = "When checked, this parameter triggers an update when the file(s) on the disk change."
        Menu_MoveItem(itm1, "Simplify", "Graft")

        Dim itm2 = Menu_CustomSingleNewValueItem()
        ' The new-file and directory pickers are enabled only while the parameter has no sources.
        ' Each is placed relative to the matching existing-file item.
        itm2.Enabled = (SourceCount = 0)
        menu.Items.Add(itm2)
        Menu_MoveItem(itm2, PickOneOldFile)

        Dim itm3 = Menu_CustomSingleDirectoryItem()
        itm3.Enabled = (SourceCount = 0)
        menu.Items.Add(itm3)
        Menu_MoveItem(itm3, PickMultipleOldFiles)
      End If
    End Sub

    ''' <summary>
    ''' Records an undo step before toggling synchronization. It then refreshes the layout so the
    ''' state tag appears or disappears, and finally expires the solution.
    ''' </summary>
    Private Sub Menu_SynchronizeClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Synchronize Files")

      ExpireOnFileEvent = Not ExpireOnFileEvent

      ' Redrawing is skipped when the parameter has no attributes.
      If Not Attributes Is Nothing Then
        Attributes.GetTopLevel.ExpireLayout()
        Instances.InvalidateCanvas()
      End If

      OnObjectChanged(GH_ObjectEventType.Options)
      ' A new solution rebuilds the watchers, or removes them when synchronizing is off.
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The base class's single-value and multi-value menu items are replaced by open-file dialogs.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneOldFile, Nothing, AddressOf Menu_SingleExistingItemClicked)
    End Function

    Protected Function Menu_CustomSingleNewValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneNewFile, Nothing, AddressOf Menu_SingleNewItemClicked)
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickMultipleOldFiles, Nothing, AddressOf Menu_MultipleItemClicked)
    End Function

    Protected Function Menu_CustomSingleDirectoryItem() As ToolStripMenuItem
      Return New ToolStripMenuItem(PickOneDirectory, Nothing, AddressOf Menu_SingleDirectoryClicked)
    End Function

    Private Const PickOneNewFile As String = "Select new file location"
    Private Const PickOneOldFile As String = "Select one existing file"
    Private Const PickMultipleOldFiles As String = "Select many existing files"
    Private Const PickOneDirectory As String = "Select a directory"

    ''' <summary>
    ''' Each dialog handler follows the same order: show the dialog and return on anything but Ok
    ''' without touching data, then record an undo event, replace the persistent data, raise the
    ''' change event and expire the solution.
    ''' </summary>
    Private Sub Menu_SingleExistingItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Using dialog = New Eto.Forms.OpenFileDialog() With _
                      {
                          .Title = PickOneOldFile,
                          .MultiSelect = False,
                          .CheckFileExists = True
                      }

        AddFileFilters(dialog.Filters)

        Dim rc = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If rc <> Eto.Forms.DialogResult.Ok Then
          Return
        End If

        ' Recording before Clear lets undo restore the previous paths.
        RecordPersistentDataEvent(PickOneOldFile)

        PersistentData.Clear()
        PersistentData.Append(New GH_String(dialog.FileName))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End Using
    End Sub

    Private Sub Menu_SingleNewItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' With CheckFileExists set to False, the user can name a file that does not exist yet, such
      ' as an output location.
      Using dialog = New Eto.Forms.SaveFileDialog() With _
                      {
                          .Title = PickOneNewFile,
                          .CheckFileExists = False
                      }

        AddFileFilters(dialog.Filters)

        Dim rc = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If rc <> Eto.Forms.DialogResult.Ok Then
          Return
        End If

        RecordPersistentDataEvent(PickOneNewFile)

        PersistentData.Clear()
        PersistentData.Append(New GH_String(dialog.FileName))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End Using
    End Sub

    Private Sub Menu_MultipleItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Using dialog = New Eto.Forms.OpenFileDialog() With _
                      {
                          .Title = PickMultipleOldFiles,
                          .MultiSelect = True
                      }

        AddFileFilters(dialog.Filters)

        Dim rc = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If rc <> Eto.Forms.DialogResult.Ok Then
          Return
        End If

        RecordPersistentDataEvent(PickMultipleOldFiles)

        PersistentData.Clear()
        ' Each selected file becomes its own item, in the order the dialog returns them.
        For Each filename In dialog.Filenames
          PersistentData.Append(New GH_String(filename))
        Next filename

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End Using
    End Sub

    Private Sub Menu_SingleDirectoryClicked(ByVal sender As Object, ByVal e As EventArgs)
      Using dialog = New Eto.Forms.SelectFolderDialog() With _
                      {
                          .Title = PickOneDirectory
                      }


        ' With exactly one stored path, the dialog opens in that path's folder; with none or
        ' several, the dialog's own default start folder is used.
        If Me.PersistentDataCount = 1 Then
          For Each fileBox As GH_String In Me.PersistentData.NonNulls
            If fileBox IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(fileBox.Value) Then
              dialog.Directory = Path.GetDirectoryName(fileBox.Value)
              Exit For
            End If
          Next fileBox
        End If

        Dim rc = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If rc <> Eto.Forms.DialogResult.Ok Then
          Return
        End If

        RecordPersistentDataEvent(PickOneDirectory)

        PersistentData.Clear()
        ' A directory separator is appended when missing, so the value reads as a folder.
        ' Path.GetDirectoryName on that value later returns the folder itself, which the
        ' pre-selection above relies on.
        PersistentData.Append(New GH_String(If(dialog.Directory.EndsWith(String.Format("{0}", Path.DirectorySeparatorChar)), dialog.Directory, dialog.Directory & Path.DirectorySeparatorChar)))

        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End Using
    End Sub
#End Region

#Region "File watching"
    Public Overrides ReadOnly Property StateTags() As GH_StateTagList
      Get
        Dim list = MyBase.StateTags
        ' The synchronize tag is added on top of the base tags only while file watching is on.
        If (ExpireOnFileEvent) Then list.Add(New GH_StateTag_Synchronize())

        Return list
      End Get
    End Property

    Public Property ExpireOnFileEvent() As Boolean

    ''' <summary>
    ''' Disposes and clears every watcher, so no watcher from an earlier collection outlives the
    ''' current data.
    ''' </summary>
    Private Sub DestroyFileWatchers()
      For Each watcher In m_watchers
        watcher.Dispose()
      Next watcher
      m_watchers.Clear()
    End Sub

    Private m_watchers As New List(Of GH_FileWatcher)()

    ''' <summary>
    ''' Old watchers are removed before the base collection runs, then one watcher is created for
    ''' each non-blank path that exists on disk. A path to a file that does not yet exist gets no
    ''' watcher, so creating that file later triggers nothing.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      DestroyFileWatchers()
      MyBase.OnVolatileDataCollected()

      If (ExpireOnFileEvent) Then
        For Each source In m_data.AllData(True)
          Dim file_path = CType(source, GH_String)
          If Not String.IsNullOrWhiteSpace(file_path.Value) AndAlso File.Exists(file_path.Value) Then
            Dim watcher = GH_FileWatcher.CreateFileWatcher(file_path.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)

            m_watchers.Add(watcher)
          End If

        Next
      End If
    End Sub

    ''' <summary>
    ''' Runs when a watched file changes. The watchers are dropped first so further events from the
    ''' same change do not trigger again. The parameter is then expired without recomputing, and the
    ''' document starts a new solution, whose data collection recreates the watchers.
    ''' </summary>
    Private Sub FileEventHandler(ByVal filename As String)
      DestroyFileWatchers()
      ExpireSolution(False)

      Dim doc = Me.OnPingDocument()
      ' A parameter without a document is only expired.
      If doc IsNot Nothing Then
        doc.NewSolution(False)
      End If
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
      End Get
    End Property

    ''' <summary>
    ''' The parameter's own settings are written before the base data, under the keys that Read
    ''' looks for.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
      writer.SetString("FileFilter", FileFilter)

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set first, so a file that lacks either key loads with the all-files filter
      ' and synchronization off.
      FileFilter = AllFilesFilter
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
