' Reports version details and keeps a local version history file, fetched by
' SyncVersionHistoryData through the downloader and read back as lines by VersionHistoryData.
Imports System
Imports System.Text
Imports System.IO

Imports GH_IO.Types
Imports GH_Util
Imports System.Reflection

Namespace Grasshopper
Public NotInheritable Class Versioning
  Private Sub New()
    'No objects are created from this static class
  End Sub

  Public Shared ReadOnly Property Version() As GH_Version
    Get
      ' Major and minor are fixed at 1.0, and the third part follows the running Rhino major
      ' version.
      Return New GH_Version(1, 0, Rhino.RhinoApp.Version.Major)
    End Get
  End Property

  Public Shared ReadOnly Property VersionString() As String
    Get
      Return Version.ToString()
    End Get
  End Property

  Public Shared ReadOnly Property BuildDate() As String
    Get
      Dim package_version As System.Version = System.[Reflection].Assembly.GetExecutingAssembly().GetName().Version
      Dim vn As New GH_IO.VersionNumber(package_version)
      Return vn.Time.ToLongDateString() & " " & vn.Time.ToShortTimeString()
    End Get
  End Property

  Public Shared Sub SyncVersionHistoryData()
    ' The downloader runs as a separate process that is not awaited, so the file may still be old
    ' when read.
    Grasshopper.Utility.InvokeDownloader(Folders.VersionHistoryUrl, Folders.VersionHistoryFile, True)
  End Sub

  Public Shared Function VersionHistoryData() As String()
    Try
      Dim data As Byte() = File.ReadAllBytes(Folders.VersionHistoryFile)
      If data Is Nothing Then Return Nothing
      If data.Length = 0 Then Return Nothing

      ' Each newline character splits on its own, so CRLF endings leave empty entries between
      ' lines.
      Return Encoding.UTF8.GetString(data).Split(Environment.NewLine.ToCharArray())
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
End Class
End Namespace
