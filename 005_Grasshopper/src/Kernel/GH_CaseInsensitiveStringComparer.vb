' Orders strings without regard to case by comparing their invariant upper-case forms, with
' Nothing sorting before any string.
Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Give access to string comparing in Grasshopper
  ''' </summary>
  Public Class GH_CaseInsensitiveStringComparer
    Implements IComparer(Of String)
    Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
      ' Two Nothing values count as equal, and a single Nothing ranks first.
      If x Is Nothing AndAlso y Is Nothing Then Return 0
      If x Is Nothing Then Return -1
      If y Is Nothing Then Return 1

      ' Upper-casing both sides makes "abc" and "ABC" compare as 0, while String.CompareTo still
      ' orders the result by the current culture.
      Return x.ToUpperInvariant().CompareTo(y.ToUpperInvariant())
    End Function
  End Class
End Namespace
