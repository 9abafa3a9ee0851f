Namespace GH_IO

  ''' <summary>
  ''' An assembly version number read the way automatic build numbers are made: the build part
  ''' counts days since 1 January 2000 and the revision part counts two-second steps since
  ''' midnight, so together they give the local time of the build.
  ''' </summary>
  Public NotInheritable Class VersionNumber
    Private ReadOnly m_version As Version

    Public Sub New(version As Version)
      If version Is Nothing Then Throw New ArgumentNullException("version")
      m_version = version
    End Sub

    ''' <summary>The build time the version number stands for, for example 1.0.8766.3600 is 1 January 2024, 02:00.</summary>
    Public ReadOnly Property Time As Date
      Get
        Dim days As Integer = Math.Max(m_version.Build, 0)
        Dim steps As Integer = Math.Max(m_version.Revision, 0)
        Return New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Local).AddDays(days).AddSeconds(2.0 * steps)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return m_version.ToString()
    End Function
  End Class

End Namespace
