Imports System.Globalization

Namespace GH_IO.Types

  ''' <summary>
  ''' A three-part version number (major.minor.revision). Versions compare part by part, major
  ''' first.
  ''' </summary>
  Public Structure GH_Version
    Implements IComparable(Of GH_Version)

    Public major As Integer
    Public minor As Integer
    Public revision As Integer

    Public Sub New(major As Integer, minor As Integer, revision As Integer)
      Me.major = major
      Me.minor = minor
      Me.revision = revision
    End Sub

    Public Sub New(other As GH_Version)
      Me.major = other.major
      Me.minor = other.minor
      Me.revision = other.revision
    End Sub

    ''' <summary>
    ''' Each part is consulted only when all earlier parts are equal. So 1.2.0 against 1.0.9 is
    ''' positive: the minors 2 and 0 decide, even though the revision 0 is below 9.
    ''' </summary>
    Public Function CompareTo(other As GH_Version) As Integer Implements IComparable(Of GH_Version).CompareTo
      If major <> other.major Then Return major.CompareTo(other.major)
      If minor <> other.minor Then Return minor.CompareTo(other.minor)
      Return revision.CompareTo(other.revision)
    End Function

    ''' <summary>
    ''' A boxed GH_Version with the same three parts is equal. Any other object, including Nothing,
    ''' fails the TypeOf test and gives False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      If Not (TypeOf obj Is GH_Version) Then Return False
      Return CompareTo(DirectCast(obj, GH_Version)) = 0
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' Equal versions always produce equal hashes. For example, 2.1.3 gives (2000 + 1) * 10000 +
      ' 3 = 20010003.
      Return (major * 1000 + minor) * 10000 + revision
    End Function

    ''' <summary>Formats as "major.minor.revision", for example "1.0.7".</summary>
    Public Overrides Function ToString() As String
      Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", major, minor, revision)
    End Function

    ''' <summary>
    ''' Every operator defers to CompareTo, so the operators, Equals and sorting all agree on order
    ''' and equality.
    ''' </summary>
    Public Shared Operator =(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) = 0
    End Operator
    Public Shared Operator <>(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) <> 0
    End Operator
    Public Shared Operator <(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) < 0
    End Operator
    Public Shared Operator >(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) > 0
    End Operator
    Public Shared Operator <=(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) <= 0
    End Operator
    Public Shared Operator >=(a As GH_Version, b As GH_Version) As Boolean
      Return a.CompareTo(b) >= 0
    End Operator
  End Structure

End Namespace
