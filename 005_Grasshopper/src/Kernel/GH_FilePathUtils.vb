Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Helpers for file paths: comparing them the way the file system does, and telling full paths
  ''' from relative ones.
  ''' </summary>
  Public NotInheritable Class GH_FilePathUtils
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Compares full paths: separators are unified and case is ignored where the file system
    ''' ignores it.
    ''' </summary>
    Public NotInheritable Class FilePathComparer
      Implements IEqualityComparer(Of String), IComparer(Of String)

      Private ReadOnly m_comparison As StringComparison

      Public Sub New(ByVal ignoreCase As Boolean)
        m_comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
      End Sub

      Private Shared Function Normalise(ByVal path As String) As String
        If path Is Nothing Then Return String.Empty
        Dim p As String = path.Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
        Return p.TrimEnd(IO.Path.DirectorySeparatorChar)
      End Function

      Public Overloads Function Equals(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
        Return String.Equals(Normalise(x), Normalise(y), m_comparison)
      End Function

      Public Overloads Function GetHashCode(ByVal obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
        Dim p As String = Normalise(obj)
        If m_comparison = StringComparison.OrdinalIgnoreCase Then p = p.ToUpperInvariant()
        Return p.GetHashCode()
      End Function

      Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
        Return String.Compare(Normalise(x), Normalise(y), m_comparison)
      End Function
    End Class

    Private Shared ReadOnly m_comparer As New FilePathComparer(Environment.OSVersion.Platform <> PlatformID.Unix)

    ''' <summary>
    ''' Gets the comparer for paths on this system (case-insensitive except on Unix).
    ''' </summary>
    Public Shared ReadOnly Property PathComparer As FilePathComparer
      Get
        Return m_comparer
      End Get
    End Property

    ''' <summary>
    ''' Gets whether a path names its root, so it does not depend on the current folder.
    ''' </summary>
    Public Shared Function IsFullyQualifiedPath(ByVal path As String) As Boolean
      If String.IsNullOrEmpty(path) Then Return False
      If path.StartsWith("\\") OrElse path.StartsWith("//") Then Return True
      If path.Length >= 3 AndAlso Char.IsLetter(path(0)) AndAlso path(1) = ":"c AndAlso (path(2) = "\"c OrElse path(2) = "/"c) Then Return True
      Return IO.Path.DirectorySeparatorChar = "/"c AndAlso path.StartsWith("/")
    End Function

    ''' <summary>
    ''' Gets whether a path (or a file uri) names its root; when it does, the path is given back in
    ''' its full form, with environment variables expanded.
    ''' </summary>
    Public Shared Function TryGetFullyQualifiedPath(ByRef path As String) As Boolean
      If String.IsNullOrWhiteSpace(path) Then Return False
      Dim candidate As String = Environment.ExpandEnvironmentVariables(path.Trim())
      Dim uri As Uri = Nothing
      If Uri.TryCreate(candidate, UriKind.Absolute, uri) AndAlso uri.IsFile Then candidate = uri.LocalPath
      If Not IsFullyQualifiedPath(candidate) Then Return False
      Try
        path = IO.Path.GetFullPath(candidate)
      Catch ex As Exception
        Return False
      End Try
      Return True
    End Function
  End Class
End Namespace
