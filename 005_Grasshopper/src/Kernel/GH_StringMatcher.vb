' Scores how well a string matches a search key. Each match test enabled in a GH_MatchLevel flag
' set adds a fixed number of points. A Levenshtein edit distance gives a small fallback score when
' nothing else matched.
Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Provides string matching functions.
  ''' </summary>
  Public Class GH_StringMatcher

    Public Shared Function ComputeWeight(value As String, key As String, comp As StringComparison) As Integer
      ' Passes the fixed flag value 63 to the general overload.
      Return ComputeWeight(value, key, CType(63, GH_MatchLevel), comp)
    End Function

    ''' <summary>
    ''' Each passing test adds to the total: Exact, Start, WordExact and WordStart add 100 each, and
    ''' Contains adds 10. For example, value "Move Point" with key "Move" passes Start, WordExact,
    ''' WordStart and Contains for 310, while key "Point" passes WordExact, WordStart and Contains
    ''' for 210.
    ''' </summary>
    Public Shared Function ComputeWeight(value As String, key As String, level As GH_MatchLevel, comp As StringComparison) As Integer
      Dim weight As Integer = 0

      If (level And GH_MatchLevel.Exact) = GH_MatchLevel.Exact Then
        If Match_01_Exact(value, key, comp) Then weight += 100
      End If
      If (level And GH_MatchLevel.Start) = GH_MatchLevel.Start Then
        If Match_02_Start(value, key, comp) Then weight += 100
      End If
      If (level And GH_MatchLevel.WordExact) = GH_MatchLevel.WordExact Then
        If Match_03_WordExact(value, key, comp) Then weight += 100
      End If
      If (level And GH_MatchLevel.WordStart) = GH_MatchLevel.WordStart Then
        If Match_04_WordStart(value, key, comp) Then weight += 100
      End If
      If (level And GH_MatchLevel.Contains) = GH_MatchLevel.Contains Then
        If Match_05_Contains(value, key, comp) Then weight += 10
      End If
      ' Any test that passed has already added at least 10, so the fuzzy score is added only when
      ' nothing matched.
      If weight < 10 AndAlso (level And GH_MatchLevel.Fuzzy) = GH_MatchLevel.Fuzzy Then
        weight += Match_06_Fuzzy(value, key, comp)
      End If

      Return weight
    End Function

    Private Shared Function Match_01_Exact(value As String, key As String, comp As StringComparison) As Boolean
      Return value.Equals(key, comp)
    End Function

    Private Shared Function Match_02_Start(value As String, key As String, comp As StringComparison) As Boolean
      Return value.StartsWith(key, comp)
    End Function

    Private Shared Function Match_03_WordExact(value As String, key As String, comp As StringComparison) As Boolean
      Dim idx = value.IndexOf(key, comp)
      If idx < 0 Then Return False

      Dim wordStart = False
      Dim wordEnd = False

      ' The match is a whole word only when whitespace or a string end lies on both sides of the
      ' index IndexOf returned.
      If idx = 0 Then wordStart = True Else wordStart = Char.IsWhiteSpace(value(idx - 1))
      If idx = value.Length - key.Length Then wordEnd = True Else wordEnd = Char.IsWhiteSpace(value(idx + key.Length))

      Return If(wordStart = False, False, wordEnd)
    End Function

    Private Shared Function Match_04_WordStart(value As String, key As String, comp As StringComparison) As Boolean
      Dim idx = value.IndexOf(key, comp)
      If idx < 0 Then Return False

      Dim ok = True
      ' A match at index 0 needs no check, because the start of the string counts as a word start.
      If idx > 0 Then ok = Char.IsWhiteSpace(value(idx - 1))

      Return ok
    End Function

    Private Shared Function Match_05_Contains(value As String, key As String, comp As StringComparison) As Boolean
      Return (value.IndexOf(key, comp) >= 0)
    End Function

    Private Shared Function Match_06_Fuzzy(value As String, key As String, comp As StringComparison) As Integer
      ' Both strings are upper-cased here, so the comparison mode passed in plays no part in the
      ' fuzzy score.
      Dim dist As Integer = LevenshteinDistance(key.ToUpperInvariant, value.ToUpperInvariant)

      ' For example, key "PONT" against value "POINT" gives distance 1 and a score of 9. A
      ' distance above 10, or above three quarters of the value's length, scores 0.
      If dist > 10 Then Return 0
      If dist > 0.75 * value.Length Then Return 0
      Return 10 - dist

    End Function

    Public Shared Function LevenshteinDistance(A As String, B As String) As Integer
      ' Cell (i,j) holds the edit distance between the first i characters of A and the first j
      ' characters of B. Row 0 and column 0 are the costs against an empty prefix.
      Dim distance(A.Length, B.Length) As Integer

      For i = 0 To A.Length Step 1
        distance(i, 0) = i
      Next

      For j = 0 To B.Length Step 1
        distance(0, j) = j
      Next

      For j = 1 To B.Length Step 1
        For i = 1 To A.Length Step 1
          Dim cost As Integer = 0
          ' Each cell takes the cheapest of three steps: a deletion plus 1, an insertion plus 1,
          ' or a diagonal step that is free when the characters are equal. For example, "CAT"
          ' against "CUT" ends at 1.
          If A.Chars(i - 1) <> B.Chars(j - 1) Then cost = 1
          Dim mutation As Integer = distance(i - 1, j) + 1
          Dim insertion As Integer = distance(i, j - 1) + 1
          Dim deletion As Integer = distance(i - 1, j - 1) + cost

          distance(i, j) = Math.Min(Math.Min(mutation, insertion), deletion)
        Next
      Next

      Return distance(A.Length, B.Length)

    End Function

  End Class

End Namespace
