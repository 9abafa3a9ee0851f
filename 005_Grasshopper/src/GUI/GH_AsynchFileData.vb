' Each instance registers in a shared list. A shared one-shot System.Threading.Timer, re-armed
' after every tick, runs about once a second on a pool thread and, under a shared lock, refreshes
' local files on every tick and other files on every tenth tick. A refresh takes a FileState
' snapshot of the file's existence, size and UTC timestamps. If the snapshot is the first one, or
' differs from the last, the thumbnail is fetched again and the callback is marshalled to Rhino's
' UI thread. Thumbnails come from GH_DocumentIO, optionally through a shared cache of at most nine
' entries keyed by FileState.
Imports Grasshopper.Kernel
Imports Rhino

Namespace Grasshopper.GUI
''' <summary>
''' This class is used for asynchronous file operations.
''' On a timer interval, the state of the file will be checked.
''' If any state changes are detected, an update event will be triggered.
''' 
''' This class uses a shared timer between all instances, so the impact
''' on UI performance is minimal.
''' </summary>
Public Class GH_AsynchFileData : Implements IDisposable
  ''' <summary>
  ''' This is an immutable snapshot of one file. Two snapshots are equal only if every field
  ''' matches, with paths compared through GH_FilePathUtils.PathComparer.
  ''' </summary>
  Private NotInheritable Class FileState
    Implements IComparable(Of FileState)

    ''' <summary>
    ''' A missing file, or a FileInfo failure, leaves Exists False, Size -1 and both dates at
    ''' Date.MinValue.
    ''' </summary>
    Public Sub New(ByVal uri As String)
      If String.IsNullOrWhiteSpace(uri) Then Throw New ArgumentNullException("uri")

      _Path = uri

      _Size = -1
      _Exists = False

      _DateCreated = Date.MinValue
      _DateChanged = Date.MinValue

      If IO.File.Exists(uri) Then

        Dim info As IO.FileInfo
        Try

          info = New IO.FileInfo(uri)

        Catch ex As Exception

          Return

        End Try

        _Exists = True
        _Size = info.Length
        _DateCreated = info.CreationTimeUtc
        _DateChanged = info.LastWriteTimeUtc

      End If
    End Sub

    Private ReadOnly _Path As String
    Public ReadOnly Property Path As String
      Get
        Return _Path
      End Get
    End Property

    Private ReadOnly _Exists As Boolean
    Public ReadOnly Property Exists As Boolean
      Get
        Return _Exists
      End Get
    End Property

    Private ReadOnly _Size As Long
    Public ReadOnly Property Size As Long
      Get
        Return _Size
      End Get
    End Property

    Private ReadOnly _DateCreated As Date
    Public ReadOnly Property DateCreated As Date
      Get
        Return _DateCreated
      End Get
    End Property

    Private ReadOnly _DateChanged As Date
    Public ReadOnly Property DateChanged As Date
      Get
        Return _DateChanged
      End Get
    End Property

    ''' <summary>
    ''' The reference check makes a state equal to itself, and Nothing equal to Nothing, without
    ''' reading any fields.
    ''' </summary>
    Public Shared Operator =(ByVal a As FileState, ByVal b As FileState) As Boolean
      If Object.ReferenceEquals(a, b) Then Return True

      If a.Exists <> b.Exists Then Return False
      If a.Size <> b.Size Then Return False
      If a.DateCreated.CompareTo(b.DateCreated) <> 0 Then Return False
      If a.DateChanged.CompareTo(b.DateChanged) <> 0 Then Return False

      If Not GH_FilePathUtils.PathComparer.Equals(a.Path, b.Path) Then Return False

      Return True
    End Operator

    Public Shared Operator <>(ByVal a As FileState, ByVal b As FileState) As Boolean
      Return Not (a = b)
    End Operator

    ''' <summary>
    ''' Nothing sorts first. Otherwise states are ordered by existence (False before True), then
    ''' size, creation time, change time and path.
    ''' </summary>
    Public Function CompareTo(ByVal other As FileState) As Integer Implements IComparable(Of FileState).CompareTo
      If other Is Nothing Then Return 1

      Dim diff As Integer
      diff = Me.Exists.CompareTo(other.Exists)
      If diff <> 0 Then Return diff

      diff = Me.Size.CompareTo(other.Size)
      If diff <> 0 Then Return diff

      diff = Me.DateCreated.CompareTo(other.DateCreated)
      If diff <> 0 Then Return diff

      diff = Me.DateChanged.CompareTo(other.DateChanged)
      If diff <> 0 Then Return diff

      diff = GH_FilePathUtils.PathComparer.Compare(Me.Path, other.Path)
      If diff <> 0 Then Return diff

      Return 0
    End Function
  End Class

  Private _fileState As FileState
  Private _fileImage As Drawing.Bitmap
  Private _disposed As Boolean

  ''' <summary>
  ''' Maximum number of thumbnail images to be cached.
  ''' </summary>
  Private Const CachedThumbnails As Integer = 9


  ''' <summary>
  ''' This counts timer ticks. Its value modulo 10 throttles non-local files to every tenth tick.
  ''' </summary>
  Private Shared SharedCounter As Integer = 0
  Private Shared ReadOnly SharedLock As Object = New Object()
  Private Shared ReadOnly SharedInstances As List(Of GH_AsynchFileData) = New List(Of GH_AsynchFileData)()
  ''' <summary>
  ''' A due time of 1000 ms with a period of -1 fires once. TimerTickHandler re-arms the timer
  ''' itself, so ticks never overlap.
  ''' </summary>
  Private Shared ReadOnly SharedTimer As System.Threading.Timer = New System.Threading.Timer(AddressOf TimerTickHandler, Nothing, 1000, -1)
  ''' <summary>
  ''' The list is oldest-first, so trimming from index 0 drops the oldest thumbnails.
  ''' </summary>
  Private Shared ReadOnly Thumbnails As List(Of (FileState, Bitmap)) = New List(Of (FileState, Bitmap))(CachedThumbnails)


  Public ReadOnly FilePath As String
  Public ReadOnly IsLocal As Boolean

  ''' <summary>
  ''' A path with no root, or with the root "/", counts as local. A drive-letter root is local only
  ''' when it matches a Fixed or Ram drive. UNC roots, unmatched drives and any exception give
  ''' False. Example: root "C:" becomes "C:\" before it is compared with DriveInfo names.
  ''' </summary>
  Private Shared Function DetermineLocality(ByVal path As String) As Boolean
    Try

      Dim root As String = IO.Path.GetPathRoot(path)
      If String.IsNullOrWhiteSpace(root) Then Return True
      If root.Equals("/", StringComparison.Ordinal) Then Return True

      If root.Contains(":") Then

        If Not root.EndsWith("\") Then root += "\"

        For Each drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
          If drive.Name.Equals(root, StringComparison.OrdinalIgnoreCase) Then

            Select Case drive.DriveType
              Case IO.DriveType.Ram, IO.DriveType.Fixed
                Return True

              Case Else
                Return False

            End Select

          End If
        Next
        Return False

      ElseIf root.StartsWith("\\", StringComparison.Ordinal) Then

        Return False

      End If

    Catch ex As Exception


    End Try

    Return False
  End Function


  ''' <summary>
  ''' Initializes a new instance of the <see cref="GH_AsynchFileData"/> class.
  ''' </summary>
  ''' <param name="filePath">File path to monitor.</param>
  ''' <param name="harvestThumbnail">Whether or not to create thumbnails</param>
  ''' <param name="callback">Invoke callback whenever file state changes. Note: this delegate will be invoked on the UI thread.</param>
  Public Sub New(ByVal filePath As String, ByVal harvestThumbnail As Boolean, ByVal callback As FileChangedDelegate)
    Me.New(filePath, harvestThumbnail, False, callback)
  End Sub

  ''' <summary>
  ''' The instance is registered right away, but its first snapshot is taken on a later tick. Until
  ''' then the file properties return their defaults and IsFileData is False.
  ''' </summary>
  Friend Sub New(ByVal filePath As String, ByVal harvestThumbnail As Boolean, ByVal cacheThumbnail As Boolean, ByVal callback As FileChangedDelegate)
    If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("location cannot be null or empty")

    Me.FilePath = filePath
    Me.Callback = callback
    Me.HarvestThumbnail = harvestThumbnail
    Me.CacheThumbnail = cacheThumbnail
    Me.IsLocal = DetermineLocality(filePath)

    SyncLock SharedLock
      SharedInstances.Add(Me)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Taking SharedLock makes Dispose wait for any tick in progress, so a tick never works on a
  ''' half-disposed instance.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If Not _disposed Then
      SyncLock SharedLock
        _disposed = True

        DisposeThumbnail()
        SharedInstances.Remove(Me)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' The timer is stopped while the list is processed and re-armed after the lock is released. The
  ''' list is walked backwards so that RemoveAt does not skip entries.
  ''' </summary>
  Private Shared Sub TimerTickHandler(ByVal state As Object)
    SyncLock SharedLock

      SharedCounter += 1
      SharedTimer.Change(-1, -1)

      For i As Integer = SharedInstances.Count - 1 To 0 Step -1

        If SharedInstances(i) Is Nothing OrElse SharedInstances(i)._disposed Then
          SharedInstances.RemoveAt(i)
          Continue For
        End If

        ' At one tick per second, a non-local file is checked roughly every ten seconds.
        If SharedInstances(i).IsLocal OrElse (SharedCounter Mod 10) = 0 Then
          SharedInstances(i).UpdateProperties()
        End If
      Next

    End SyncLock
    SharedTimer.Change(1000, -1)
  End Sub

  ''' <summary>
  ''' The first call always stores a state and fires the callback, even for a missing file. Later
  ''' calls fire it only when the snapshot changes. Exceptions are swallowed.
  ''' </summary>
  Public Sub UpdateProperties()
    If _disposed Then Return

    Try

      Dim oldState = _fileState
      If oldState Is Nothing Then

        _fileState = New FileState(FilePath)
        EnsureThumbnail()
        InvokeCallback()
        Return

      End If

      Dim newState As New FileState(FilePath)
      If newState <> oldState Then
        _fileState = newState
        DisposeThumbnail()
        ' Clearing the image makes EnsureThumbnail fetch a new one instead of returning early.
        _fileImage = Nothing

        EnsureThumbnail()
        InvokeCallback()
        Return

      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Cache entries for other paths are skipped. An entry for the same path but a different state is
  ''' stale and is removed. A matching entry is shared directly by caching instances and cloned for
  ''' the others, so that their own DisposeThumbnail never disposes the cached bitmap.
  ''' </summary>
  Private Sub EnsureThumbnail()
    If _disposed Then Return
    If _fileImage IsNot Nothing OrElse Not HarvestThumbnail Then Return

    'Check cache
    For i As Integer = Thumbnails.Count - 1 To 0 Step -1

      If Not GH_FilePathUtils.PathComparer.Equals(Thumbnails(i).Item1.Path, _fileState.Path) Then Continue For

      If Thumbnails(i).Item1 = _fileState Then
        _fileImage = Thumbnails(i).Item2

        If Not CacheThumbnail Then
          _fileImage = CType(_fileImage.Clone(), Bitmap)
        End If
        Exit For
      End If

      Thumbnails.RemoveAt(i)
    Next

    If _fileImage IsNot Nothing Then
      Return
    End If

    'No thumbnail in cache, harvest it!
    Me._fileImage = GH_DocumentIO.GetDocumentThumbnail(FilePath)

    ' Only caching instances add entries. Once the cache holds more than CachedThumbnails entries,
    ' the oldest are removed from the front.
    If CacheThumbnail _
    AndAlso _fileImage IsNot Nothing Then
      Thumbnails.Add((Me._fileState, Me._fileImage))
      If Thumbnails.Count > CachedThumbnails Then
        Thumbnails.RemoveRange(0, Thumbnails.Count - CachedThumbnails)
      End If
    End If
  End Sub

  Private Sub DisposeThumbnail()
    ' With caching on, the bitmap may be shared with the cache and with other instances, so it is
    ' not disposed here.
    If CacheThumbnail Then Return

    'If caching is disabled, dispose thumbnail images.
    If _fileImage IsNot Nothing Then
      _fileImage.Dispose()
    End If
  End Sub


  Private Sub InvokeCallback()
    If _disposed Then Return
    ' Me is passed as the callback's single sender argument, which matches FileChangedDelegate.
    RhinoApp.InvokeOnUiThread(Callback, Me)
  End Sub

  Public Property HarvestThumbnail As Boolean


  Public Delegate Sub FileChangedDelegate(ByVal sender As GH_AsynchFileData)
  Public Property Callback As FileChangedDelegate

  Private ReadOnly CacheThumbnail As Boolean

  Public ReadOnly Property IsFileData As Boolean
    Get
      If _disposed Then Return False

      Return (_fileState IsNot Nothing)
    End Get
  End Property

#Region "File Properties"
  ''' <summary>
  ''' -1 is returned both before the first snapshot and for a missing file. The state is read into a
  ''' local variable once because the timer thread may replace it at any time.
  ''' </summary>
  Public ReadOnly Property FileSize As Long
    Get
      If _disposed Then Return -1

      Dim state = _fileState
      If state Is Nothing Then Return -1

      Return state.Size
    End Get
  End Property

  Public ReadOnly Property FileExists As Boolean
    Get
      If _disposed Then Return False

      Dim state = _fileState
      If state Is Nothing Then Return False

      Return state.Exists
    End Get
  End Property

  Public ReadOnly Property FileCreated As Date
    Get
      If _disposed Then Return Date.MinValue

      Dim state = _fileState
      If state Is Nothing Then Return Date.MinValue

      Return state.DateCreated
    End Get
  End Property

  Public ReadOnly Property FileLastChanged As Date
    Get
      If _disposed Then Return Date.MinValue

      Dim state = _fileState
      If state Is Nothing Then Return Date.MinValue

      Return state.DateChanged
    End Get
  End Property

  Public ReadOnly Property FileThumbnail As Drawing.Bitmap
    Get
      If _disposed Then Return Nothing

      Return _fileImage
    End Get
  End Property


#End Region

End Class
End Namespace
