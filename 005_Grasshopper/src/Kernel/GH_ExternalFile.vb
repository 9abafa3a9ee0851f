' Describes an external Grasshopper file by its path, classifying it from the extension and lazily
' caching its size and content hash so two files can be compared for identical content.
Imports System
Imports System.IO

Namespace Grasshopper.Kernel
  Public Class GH_ExternalFile
    Private _size As Long = -1L
    Private _hash As Guid = Guid.Empty
    Private ReadOnly _FilePath As String
    Private ReadOnly _FileName As String
    Private ReadOnly _FileType As GH_ExternalFileType

    Public Sub New(path As String)
      If String.IsNullOrEmpty(path) Then Throw New ArgumentNullException("path")
      _FilePath = path
      _FileName = System.IO.Path.GetFileNameWithoutExtension(path)
      ' The extension is upper-cased, so the match ignores case: "Tools.gha" and "x.RHP" both
      ' become Assembly, while a path without an extension falls through to Unknown.
      Select Case System.IO.Path.GetExtension(path).ToUpperInvariant()
        Case ".RHP"
          _FileType = GH_ExternalFileType.Assembly
        Case ".GHA"
          _FileType = GH_ExternalFileType.Assembly
        Case ".GHUSER"
          _FileType = GH_ExternalFileType.UserObject
        Case ".GHCLUSTER"
          _FileType = GH_ExternalFileType.Cluster
        Case Else
          _FileType = GH_ExternalFileType.Unknown
      End Select
    End Sub

    Public ReadOnly Property FilePath As String
      Get
        Return _FilePath
      End Get
    End Property
    Public ReadOnly Property FileName As String
      Get
        Return _FileName
      End Get
    End Property
    Public ReadOnly Property FileType As GH_ExternalFileType
      Get
        Return _FileType
      End Get
    End Property

    Public ReadOnly Property FileHash As Guid
      Get
        ' Guid.Empty marks a hash not yet computed; the first read computes it through
        ' GH_Convert.FileToHash and later reads reuse it.
        If _hash = Guid.Empty Then _hash = GH_Convert.FileToHash(FilePath)
        Return _hash
      End Get
    End Property

    Public ReadOnly Property FileSize As Long
      Get
        ' -1 marks an unknown size; the length is read once and cached, so later changes to the
        ' file are not seen.
        If _size < 0L Then
          Dim info As New FileInfo(FilePath)
          _size = info.Length
        End If
        Return _size
      End Get
    End Property

    Public Function IsIdenticalTo(other As GH_ExternalFile) As Boolean
      If other Is Nothing Then Return False
      ' Size is compared first so the hash is only computed when sizes match; the paths themselves
      ' are never compared.
      If FileSize <> other.FileSize Then Return False
      If FileHash <> other.FileHash Then Return False
      Return True
    End Function

  End Class
End Namespace
