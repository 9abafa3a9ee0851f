' A Grasshopper parameter that holds file paths as GH_String values and lets the user pick one or
' several files through an open-file dialog from its context menu. An optional Synchronize mode
' watches those files on disk. Each time volatile data is collected, the old watchers are
' disposed, and while the mode is on a new watcher is made for every non-blank path. Any file
' event then disposes all watchers, expires the parameter and starts a new solution on its
' document. The synchronize flag and the dialog filter are saved with the document and fall back
' to off and all files when absent.
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas.State
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Grasshopper FilePath parameter.
    ''' </summary>
    Public Class Param_FilePath
        Inherits GH_PersistentParam(Of GH_String)

#Region " Properties and inheritance "

        ''' <summary>
        ''' Initializes a new instance of the Param_FilePath class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("File Path", "Path", "Contains a collection of file paths", "Params", "Primitive"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_String
            Return New GH_String()
        End Function

        ''' <summary>
        ''' Only a plain String gets a preferred conversion; every other input type returns Nothing
        ''' here.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_String
            If TypeOf data Is String Then
                Return New GH_String(DirectCast(data, String))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Both prompt overrides cancel at once; paths are entered through the custom single and
        ''' multiple value menu items further down instead.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_String) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_String)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        ''' <summary>
        ''' Uses the OpenFileDialog "description|pattern" filter format. Read resets it to
        ''' AllFilesFilter, which differs only in capitalisation, when a saved document has no
        ''' filter.
        ''' </summary>
        Public Property FileFilter As String = "All files|*.*"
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

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Path_24x24
            End Get
        End Property

#End Region

#Region " GUI expiration "

        ''' <summary>
        ''' Append menu items
        ''' Add File.Synchronize
        ''' </summary>
        Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(menu)

            ' The item's checked state mirrors ExpireOnFileEvent, and clicking it calls
            ' Menu_SynchronizeClicked to toggle the flag.
            Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Synchronize", AddressOf Menu_SynchronizeClicked, My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16, True, ExpireOnFileEvent)
            item.ToolTipText = "When checked, data inside this parameter is kept up-to-date with the file on the disk"

            ' Repositions the new item relative to the existing Simplify and Graft entries.
            GH_DocumentObject.Menu_MoveItem(item, "Simplify", "Graft")
        End Sub

        Private Sub Menu_SynchronizeClicked(ByVal sender As Object, ByVal e As EventArgs)
            ' The undo record is taken before the toggle, so undoing restores the previous flag.
            RecordUndoEvent("Synchronize Files")
            ExpireOnFileEvent = Not ExpireOnFileEvent
            ' The layout is expired because the Synchronize state tag appears or disappears with
            ' the flag.
            If (Me.Attributes IsNot Nothing) Then
                Me.Attributes.GetTopLevel.ExpireLayout()
                Instances.InvalidateCanvas()
            End If
            ' Recomputing collects data again, so OnVolatileDataCollected creates or drops
            ' watchers to match the new flag.
            Me.ExpireSolution(True)
        End Sub

        Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
            Dim item As New ToolStripMenuItem("Set One File Path", Nothing, AddressOf Menu_SingleItemClicked)
            Return item
        End Function

        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Dim item As New ToolStripMenuItem("Set Multiple File Paths", Nothing, AddressOf Menu_MultipleItemClicked)
            Return item
        End Function

        Private Sub Menu_SingleItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Using dialog As OpenFileDialog = New OpenFileDialog()
            dialog.Multiselect = False
            dialog.Filter = FileFilter

            ' The dialog is shown modally, owned by the document editor.
            Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
            If (rc = DialogResult.OK) Then
                ' Undo is recorded before clearing, so the old paths can be restored. Clear
                ' followed by Append leaves exactly one path.
                Me.RecordPersistentDataEvent("Set File Path")
                Me.PersistentData.Clear()
                Me.PersistentData.Append(New GH_String(dialog.FileName))

                Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                Me.ExpireSolution(True)
            End If
            End Using
        End Sub
        Private Sub Menu_MultipleItemClicked(ByVal sender As Object, ByVal e As EventArgs)
            Using dialog As OpenFileDialog = New OpenFileDialog()
            dialog.Multiselect = True
            dialog.Filter = FileFilter

            Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
            If (rc = DialogResult.OK) Then
                Me.RecordPersistentDataEvent("Set Multiple File Paths")
                Me.PersistentData.Clear()
                ' Every selected file becomes its own item, in the order the dialog returns them.
                For Each filename As String In dialog.FileNames
                    Me.PersistentData.Append(New GH_String(filename))
                Next
                Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
                Me.ExpireSolution(True)
            End If
            End Using
        End Sub

#End Region

#Region " File watchers "

        ''' <summary>
        ''' Gets the current state tags for the parameter, then adds
        ''' some parameter-related tags of its own.
        ''' </summary>
        Public Overrides ReadOnly Property StateTags() As GH_StateTagList
            Get
                ' The Synchronize tag is added to the base list only while the flag is on.
                Dim states As GH_StateTagList = MyBase.StateTags
                If (ExpireOnFileEvent) Then
                    states.Add(New GH_StateTag_Synchronize())
                End If
                Return states
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets whether this Param will update itself automatically when the
        ''' associated file changes on disk.
        ''' </summary>
        Public Property ExpireOnFileEvent As Boolean

        ''' <summary>
        ''' Holds the watchers for the current data. This parameter owns them and disposes all of
        ''' them before each rebuild.
        ''' </summary>
        Private m_watchers As New List(Of GH_FileWatcher)

        Private Sub DestroyFileWatchers()
            ' Each watcher is disposed, then the list is cleared so no disposed watcher stays
            ' referenced.
            For Each watcher In m_watchers
                watcher.Dispose()
                watcher = Nothing
            Next
            m_watchers.Clear()
        End Sub
        Protected Overrides Sub OnVolatileDataCollected()
            ' Old watchers are always destroyed first, even when the flag is now off, so turning
            ' Synchronize off stops all watching at the next collection.
            DestroyFileWatchers()

            MyBase.OnVolatileDataCollected()

            If (ExpireOnFileEvent = False) Then
                Exit Sub
            End If

            ' Blank and whitespace-only paths are skipped. For example, " " gets no watcher, while
            ' two items with the same path each get their own watcher.
            For Each item As GH_String In Me.m_data.AllData(True)
                If (Not String.IsNullOrWhiteSpace(item.Value)) Then
                    Dim w As GH_FileWatcher = GH_FileWatcher.CreateFileWatcher(item.Value, GH_FileWatcherEvents.All, AddressOf FileEventHandler)
                    m_watchers.Add(w)
                End If
            Next

            'Param watchers keep running as long as the Param does not change.
            'Watchers stop when the underlying file they are watching changes.
        End Sub
        Private Sub FileEventHandler(ByVal filename As String)
            ' Every watcher is disposed on the first event, so watching resumes only when data is
            ' collected again.
            DestroyFileWatchers()

            ' ExpireSolution(False) only marks the parameter expired. NewSolution on the owning
            ' document does the recompute, and nothing recomputes when the parameter belongs to no
            ' document.
            Me.ExpireSolution(False)
            Dim doc As GH_Document = OnPingDocument()
            If (doc IsNot Nothing) Then
                doc.NewSolution(False)
            End If
        End Sub

#End Region

#Region " Object serialization "

        ''' <summary>
        ''' Guid used to uniquely identify this parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' This fixed Guid identifies the parameter type in saved files, so changing it
                ' would stop saved instances from matching this class.
                Return New Guid("{06953BDA-1D37-4d58-9B38-4B3C74E54C8F}")
            End Get
        End Property
        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' This class's own keys are written before the base data. Read looks them up by name,
            ' so their order does not matter.
            writer.SetBoolean("ExpireOnFileEvent", ExpireOnFileEvent)
            writer.SetString("FileFilter", FileFilter)
            Return MyBase.Write(writer)
        End Function
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Defaults are set first, so files written without these keys load as all files with
            ' Synchronize off.
            FileFilter = AllFilesFilter
            ExpireOnFileEvent = False

            If (reader.ItemExists("ExpireOnFileEvent")) Then
                ExpireOnFileEvent = reader.GetBoolean("ExpireOnFileEvent")
            End If
            If (reader.ItemExists("FileFilter")) Then
                FileFilter = reader.GetString("FileFilter")
            End If

            Return MyBase.Read(reader)
        End Function

#End Region

    End Class

End Namespace
