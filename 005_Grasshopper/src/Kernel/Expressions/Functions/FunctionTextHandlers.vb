Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions

  ''' <summary>
  ''' Passes the function name, usage text and description to GH_ParserFunction. Run receives the
  ''' already evaluated arguments as a list of GH_Variant and returns one GH_Variant holding the
  ''' lower-cased text.
  ''' </summary>
  Friend Class FunctionStringLowerCase
    Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("LCase", "LCase(s)", "Converts all characters in a string to their lower case equivalent", Nothing)
    End Sub

    ''' <summary>
    ''' Both checks run before args(0) is read, so _String is only taken from an argument that has
    ''' passed the one-argument string test.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_ParamType(args(0), GH_VariantType.string)

      ' The invariant culture keeps the result independent of the machine's culture settings.
      Return New GH_Variant(args(0)._String.ToLowerInvariant())
    End Function
  End Class

  ''' <summary>
  ''' Works like the lower-case function but upper-cases the text. ToUpperInvariant is used so that
  ''' culture-specific casing rules on the machine cannot change the result.
  ''' </summary>
  Friend Class FunctionStringUpperCase
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("UCase", "UCase(s)", "Converts all characters in a string to their upper case equivalent", Nothing)
    End Sub

    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_ParamType(args(0), GH_VariantType.string)

      ' The invariant culture makes UCase("abc") give "ABC" on every machine.
      Return New GH_Variant(args(0)._String.ToUpperInvariant())
    End Function
  End Class

  Friend Class FunctionStringSubString
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("SubString", "SubString(s, i[, l])", "Returns a substring based on start char index and length", Nothing)
    End Sub

    ''' <summary>
    ''' The count check accepts two or three arguments. The third argument is only checked for being
    ''' numeric when it is present.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2, 3)
      Test_NumericParam(args(1))

      If args.Count = 3 Then Test_NumericParam(args(2))

      Dim txt As String = args(0)._String
      Dim idx As Int32 = args(1)._Int
      ' A length of -1 marks that no length was given. This makes SubString("hello", 1) return
      ' "ello", while SubString("hello", 1, 3) returns "ell".
      Dim len As Int32 = -1
      If args.Count = 3 Then len = args(2)._Int

      ' A start index must fall inside the string, so an empty string always throws and
      ' SubString("abc", 3) throws.
      If idx < 0 OrElse idx >= txt.Length Then Throw New GH_SolverException(String.Format("Function {0} has invalid parameter values", FriendlyName))

      ' The default length of -1 returns the rest of the string. A length running past the end
      ' goes to Substring, which throws ArgumentOutOfRangeException.
      If len = 0 Then
        ' A zero length returns empty text before Substring is reached, so SubString("hello", 4,
        ' 0) gives "" rather than calling Substring.
        Return New GH_Variant(String.Empty)
      ElseIf len < 0 Then
        Return New GH_Variant(txt.Substring(idx))
      Else
        Return New GH_Variant(txt.Substring(idx, len))
      End If
    End Function
  End Class

  Friend Class FunctionStringLeft
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("Left", "Left(s, i)", "Returns the [i] characters on the left hand side of the string", Nothing)
    End Sub
    ''' <summary>
    ''' Left takes a string and a numeric count. The count goes through _Int before any of the range
    ''' checks below.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_NumericParam(args(1))

      Dim txt As String = args(0)._String
      Dim num As Int32 = args(1)._Int

      ' This check runs before the count checks, so an empty string throws even for a count of 0.
      If txt.Length = 0 Then Throw New GH_SolverException(String.Format("Function {0} not defined for zero-length strings", FriendlyName))
      ' Negative counts raise a solver error instead of being treated as zero.
      If num < 0 Then Throw New GH_SolverException(String.Format("Function {0} not defined for smaller than zero parameters", FriendlyName))
      If num = 0 Then Return New GH_Variant("")

      ' Over-long counts are clamped, so Left("abc", 5) gives "abc".
      num = Math.Min(num, txt.Length)
      ' The Math.Min step above keeps num between 1 and the string length, so Substring(0, num)
      ' cannot run past the end. For example, Left("abcdef", 2) gives "ab".
      Return New GH_Variant(txt.Substring(0, num))
    End Function
  End Class

  Friend Class FunctionStringRight
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("Right", "Right(s, i)", "Returns the [i] characters on the right hand side of the string", Nothing)
    End Sub


    ''' <summary>
    ''' Right follows the same checks as Left, in the same order. The result is taken from the end
    ''' of the string.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_NumericParam(args(1))

      Dim txt As String = args(0)._String
      Dim num As Int32 = args(1)._Int

      If txt.Length = 0 Then Throw New GH_SolverException(String.Format("Function {0} not defined for zero-length strings", FriendlyName))
      If num < 0 Then Throw New GH_SolverException(String.Format("Function {0} not defined for smaller than zero parameters", FriendlyName))
      If num = 0 Then Return New GH_Variant("")
      ' Counts at or above the length return the whole string, so Right("abc", 5) gives "abc".
      ' This step also keeps txt.Length - num positive for the Substring call below.
      If num >= txt.Length Then Return New GH_Variant(txt)

      ' Right("abc", 2) takes Substring(1) and gives "bc".
      Return New GH_Variant(txt.Substring(txt.Length - num))
    End Function
  End Class

  Friend Class FunctionStringReplace
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("Replace", "Replace(s, a, b)", "Replaces all occurrences of [a] in [s], with [b]", Nothing)
    End Sub
    ''' <summary>
    ''' All three arguments must be strings. [b] may be empty, which deletes every match of [a].
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 3)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_ParamType(args(1), GH_VariantType.string)
      Test_ParamType(args(2), GH_VariantType.string)

      Dim txt As String = args(0)._String

      ' String.Replace throws ArgumentException when [a] is empty.
      txt = txt.Replace(args(1)._String, args(2)._String)

      Return New GH_Variant(txt)
    End Function
  End Class

  Friend Class FunctionStringIndexOf
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("IndexOf", "IndexOf(s, a[, i])", "Find the first character position of [a] within [s], starting the search at index [i]", Nothing)
    End Sub
    ''' <summary>
    ''' The text and the search text must be strings. The optional start index has its own checks
    ''' inside the If block.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2, 3)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_ParamType(args(1), GH_VariantType.string)

      ' Without a third argument, the search starts at the first character.
      Dim i As Int32 = 0
      If args.Count = 3 Then
        ' The numeric test for the index is done inline with its own message instead of through
        ' Test_NumericParam.
        If args(2).IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} cannot be called with a non-numeric index indicator", FriendlyName))
        i = args(2)._Int
        If i < 0 Then Throw New GH_SolverException(String.Format("Function {0} has an invalid index parameter", FriendlyName))
        ' A start past the end is clamped to the last character, so IndexOf("abcabc", "b", 10)
        ' searches from 5 and returns -1.
        i = Math.Min(i, args(0)._String.Length - 1)
      End If

      ' The result is a position in the whole string, not relative to the start index, so
      ' IndexOf("abcabc", "b", 2) gives 4. A missing match gives -1.
      Return New GH_Variant(args(0)._String.IndexOf(args(1)._String, i))
    End Function
  End Class

  Friend Class FunctionStringStartsWith
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("StartsWith", "StartsWith(s, a)", "Test whether [s] starts with [a]", Nothing)
    End Sub

    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_ParamType(args(1), GH_VariantType.string)

      ' String.StartsWith(String) compares using the current culture. An empty [a] always gives
      ' True.
      Return New GH_Variant(args(0)._String.StartsWith(args(1)._String))
    End Function
  End Class

  Friend Class FunctionStringEndsWith
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("EndsWith", "EndsWith(s, a)", "Test whether [s] ends with [a]", Nothing)
    End Sub

    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_ParamType(args(1), GH_VariantType.string)

      ' Like StartsWith, this uses a culture-sensitive comparison. An empty [a] gives True.
      Return New GH_Variant(args(0)._String.EndsWith(args(1)._String))
    End Function
  End Class

  Friend Class FunctionStringContains
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("Contains", "Contains(s, p)", "Tests whether [p] occurs within [s]", Nothing)
    End Sub

    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_ParamType(args(0), GH_VariantType.string)
      Test_ParamType(args(1), GH_VariantType.string)

      ' String.Contains is an ordinal, case-sensitive search, so Contains("Abc", "a") is False and
      ' Contains("abc", "") is True.
      Return New GH_Variant(args(0)._String.Contains(args(1)._String))
    End Function
  End Class

  Friend Class FunctionStringFormat
    Inherits GH_ParserFunction

    Public Sub New()
      MyBase.New("Format", "Format(s[, a, b, …])", "Replaces each format item in a specified String with the text equivalent of a corresponding value", Nothing)
    End Sub

    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant

      ' The empty case is handled here because Test_ParamType below reads args(0), which needs at
      ' least one argument.
      If args.Count = 0 Then
        Throw New GH_SolverException(String.Format("Function {0} has insufficient parameters", FriendlyName))
      End If

      Test_ParamType(args(0), GH_VariantType.string)
      Dim cnt As Int32 = args.Count

      ' A lone format string is returned without String.Format, so braces in it are never parsed
      ' and cannot raise FormatException.
      If cnt = 1 Then
        Return New GH_Variant(args(0)._String)
      End If

      Dim arg_list As New List(Of Object)
      ' Each argument after the format string is converted to a plain object in order. Format item
      ' {0} therefore refers to args(1) and {1} to args(2), so Format("{0}+{1}", 2, 3) gives
      ' "2+3".
      For i As Int32 = 1 To args.Count - 1
        Select Case args(i).Type
          Case GH_VariantType.complex
          ' Points and planes go in as their text form; primitives go in as raw values, so numeric
          ' format specifiers such as {0:F2} apply to them.
          Case GH_VariantType.point, GH_VariantType.plane
            arg_list.Add(args(i)._String)
          Case GH_VariantType.bool, GH_VariantType.int, GH_VariantType.double, GH_VariantType.string
            ' The raw value stored in the variant is passed through. String.Format without a
            ' provider uses the current culture, so a double may print with a comma as its decimal
            ' separator.
            arg_list.Add(args(i)._data)
          Case GH_VariantType.null
            ' Null arguments become empty text, so Format("[{0}]", null) gives "[]".
            arg_list.Add(String.Empty)
        End Select
      Next

      ' A placeholder index beyond the supplied arguments makes String.Format throw
      ' FormatException.
      Return New GH_Variant(String.Format(args(0)._String, arg_list.ToArray))
    End Function
  End Class

End Namespace
