' Holds one snapshot of a version check: how old the data is, the running and newest versions, and
' two address strings. Every field is set once by the private constructor.
Imports GH_IO.Types

Namespace Grasshopper.Plugin

    Public Class GH_LatestVersionInfo
        Public ReadOnly DataAge As TimeSpan
        Public ReadOnly CurrentVersion As GH_Version
        Public ReadOnly LatestVersion As GH_Version
        Public ReadOnly DownloadUrl As String
        Public ReadOnly InstallerUrl As String

        Public ReadOnly Property IsValid As Boolean
            Get
                ' A data age of TimeSpan.MaxValue marks results that cannot be used.
                Return DataAge <> TimeSpan.MaxValue
            End Get
        End Property

        Public ReadOnly Property IsUpToDate As Boolean
            Get
                ' Up to date when the running version equals or exceeds the latest one.
                Return CurrentVersion >= LatestVersion
            End Get
        End Property

        Private Sub New(ByVal age As TimeSpan, ByVal latest As GH_Version, ByVal downloadLink As String, ByVal installerLink As String)
            DataAge = age
            CurrentVersion = Versioning.Version
            LatestVersion = latest
            DownloadUrl = downloadLink
            InstallerUrl = installerLink
        End Sub
    End Class

End Namespace
