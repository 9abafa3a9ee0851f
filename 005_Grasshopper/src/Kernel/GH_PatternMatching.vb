Imports System.Globalization
Imports System.Threading
Imports System.Text.RegularExpressions

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Every mode treats a Nothing pattern as matching everything and a Nothing value as matching
  ''' nothing. An empty pattern matches only an empty value.
  ''' </summary>
  Public Module GH_PatternMatching

    Public Enum MatchingMode
      Equals
      Wildcards
      Regex
      Contains
      StartsWith
      EndsWith
    End Enum

    ''' <summary>
    ''' Tests whether the string @value matches the query pattern @pattern using the given matching mode.
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function IsMatch(mode As MatchingMode, value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      Select mode
        Case MatchingMode.Equals      : Return Equals(value, pattern, ignoreCase, culture)
        Case MatchingMode.Wildcards   : Return MatchWildcards(value, pattern, ignoreCase, culture)
        Case MatchingMode.Regex       : Return MatchRegex(value, pattern, ignoreCase, culture)
        Case MatchingMode.Contains    : Return Contains(value, pattern, ignoreCase, culture)
        Case MatchingMode.StartsWith  : Return StartsWith(value, pattern, ignoreCase, culture)
        Case MatchingMode.EndsWith    : Return EndsWith(value, pattern, ignoreCase, culture)
        ' Unknown modes never match.
        Case Else                     : Return False
      End Select
    End Function

    ''' <summary>
    ''' A string pattern @value matches the pattern @pattern such that the query pattern @pattern exactly matches the entire string @value. 
    ''' (value = "Hello World!", pattern = "Hello World!").
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function Equals(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      If pattern.Length = 0 Then Return value.Length = 0

      ' This is a culture-aware comparison, so equality follows the given culture's rules rather
      ' than a plain ordinal character compare.
      Return culture.CompareInfo.Compare(value, pattern, If(ignoreCase, CompareOptions.IgnoreCase, CompareOptions.None)) = 0
    End Function

    ''' <summary>
    ''' A string pattern @value matches the pattern @pattern if the pattern exists somewhere inside the value string.
    ''' </summary>
    Public Function Contains(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      ' So "" does not match "abc" here, unlike String.Contains. The same rule holds for
      ' StartsWith and EndsWith.
      If pattern.Length = 0 Then Return value.Length = 0

      Return Not (culture.CompareInfo.IndexOf(value, pattern, If(ignoreCase, CompareOptions.IgnoreCase, CompareOptions.None)) = -1)
    End Function

    ''' <summary>
    ''' A string pattern @value matches the pattern @pattern if the pattern prefixes the value string.
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function StartsWith(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      If pattern.Length = 0 Then Return value.Length = 0

      Return culture.CompareInfo.IsPrefix(value, pattern, If(ignoreCase, CompareOptions.IgnoreCase, CompareOptions.None))
    End Function

    ''' <summary>
    ''' A string pattern @value matches the pattern @pattern if the pattern postfixes the value string.
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function EndsWith(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean
      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      If pattern.Length = 0 Then Return value.Length = 0

      Return culture.CompareInfo.IsSuffix(value, pattern, If(ignoreCase, CompareOptions.IgnoreCase, CompareOptions.None))
    End Function


    ''' <summary>
    ''' A string pattern @value matches the pattern @pattern such that asterisk (*) characters serve as multi-character
    ''' wildcards while the question mark (?) forms a wildcard character. Hyphen (-) can be used to specify ranges (e.g. [A-Z]).
    ''' Exclamation mark (!) specifies the negation of a set or range (e.g. [!0-9]).
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function MatchWildcards(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean

      ' Wildcard '*' and other Like features have been preserved through Visual Basic
      ' Like clauses. This cult stuff doesn't seem to affect them...

      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      If pattern.Length = 0 Then Return value.Length = 0

      ' The thread culture is swapped for the duration of the match so culture-sensitive work
      ' follows the requested culture. isSame avoids touching it when the culture is already in
      ' place.
      Dim previous As CultureInfo = Thread.CurrentThread.CurrentCulture
      Dim isSame As Boolean = previous.Equals(culture)

      Try
        If Not isSame Then
          Thread.CurrentThread.CurrentCulture = culture
        End If

        If ignoreCase Then
          ' Case is ignored by uppercasing both sides with the same culture. This also uppercases
          ' set ranges, so "[a-z]" becomes "[A-Z]".
          Return (value.ToUpper(culture) Like pattern.ToUpper(culture))
        Else
          Return (value Like pattern)
        End If

      Finally
        ' The culture is restored even when Like throws on a malformed pattern such as an unclosed
        ' "[".
        If Not isSame Then
          Thread.CurrentThread.CurrentCulture = previous
        End If
      End Try


    End Function

    ''' <summary>
    ''' Uses a regular expression to test the string value. '.' matches any character, 
    ''' '*' repeats (the preceding character?) 0 or more times, '+' repeats one or more times.
    ''' </summary>
    ''' <param name="pattern">Query pattern.</param>
    ''' <param name="value">String to test.</param>
    ''' <param name="culture">Culture to be used during comparison.</param>
    ''' <returns>True if string matches the query pattern, false otherwise.</returns>
    Public Function MatchRegex(value As String, pattern As String, ignoreCase As Boolean, culture As CultureInfo) As Boolean

      If pattern Is Nothing Then Return True
      If value Is Nothing Then Return False
      If pattern.Length = 0 Then Return value.Length = 0

      Dim previous As CultureInfo = Thread.CurrentThread.CurrentCulture
      Dim isSame As Boolean = previous.Equals(culture)

      Try
        If Not isSame Then
          Thread.CurrentThread.CurrentCulture = culture
        End If

        Dim options As RegexOptions = RegexOptions.None

        ' Text containing CR or LF gets Multiline, so ^ and $ match at every line. Single-line
        ' text gets Singleline. Xor on None has the same effect as Or.
        If value.Contains(vbCr) OrElse value.Contains(vbLf) Then options = options Xor RegexOptions.Multiline Else options = options Xor RegexOptions.Singleline
        ' Case-insensitive regex matching uses the current thread culture, which is why that
        ' culture was swapped above.
        If ignoreCase Then options = options Or RegexOptions.IgnoreCase

        ' A bad pattern throws ArgumentException here, and the Finally block still restores the
        ' culture. The pattern is compiled again on every call.
        Dim reg As New Regex(pattern, options)
        ' The match is not anchored: "ell" matches "Hello" unless the pattern uses ^ and $.
        Return reg.IsMatch(value)

      Finally
        If Not isSame Then
          Thread.CurrentThread.CurrentCulture = previous
        End If
      End Try
    End Function

  End Module

End Namespace
