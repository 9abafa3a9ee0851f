' Parses a compact text notation for selecting data-tree branches and items into an ordered list
' of path rules plus an optional item rule, and tests paths and indices against them. FromString
' drives parsing: ProcessRuleString turns words into symbols and checks bracket structure,
' GetPathFragments and GetItemFragment cut out the brace and square blocks, and ParseRule turns
' each fragment into an IGH_Rule through the specialised parsers. Results are cached in a shared
' table keyed by input text, so equal strings give back the same instance. Apply matches a path
' element by element, backtracking for '*', then tests the index against the item rule.
Imports System.Diagnostics
Imports System.Globalization

Namespace Grasshopper.Kernel.Data

  ''' <summary>
  ''' Represents a parsed tree rule.
  ''' </summary>
  <DebuggerDisplay("{ToString()}")>
  Public NotInheritable Class GH_TreeRules

    ''' <summary>
    ''' Path rules in order, one per path element except '*', which can span several. Copied into a
    ''' new list so later changes to the caller's sequence do not reach it.
    ''' </summary>
    Private ReadOnly m_pathRules As List(Of IGH_Rule)
    ''' <summary>
    ''' Rule for the item index. Nothing means Apply accepts any index and ToString writes no item
    ''' block.
    ''' </summary>
    Private ReadOnly m_indexRule As IGH_Rule

    ''' <summary>
    ''' FromString always yields at least one path rule, but this constructor also accepts none;
    ''' Apply then matches only paths of length zero.
    ''' </summary>
    Public Sub New(pathRules As IEnumerable(Of IGH_Rule), indexRule As IGH_Rule)
      Me.m_pathRules = New List(Of IGH_Rule)
      Me.m_pathRules.AddRange(pathRules)
      Me.m_indexRule = indexRule
    End Sub

    ''' <summary>
    ''' Rebuilds notation from each rule's Notation rather than returning the input string, so words
    ''' and round brackets are gone. Path notations a and b with item notation c give "{a;b}[c]".
    ''' </summary>
    Public Overrides Function ToString() As String
      ' With no path rules the output starts with the spaced placeholder "{ }".
      If Me.m_pathRules.Count = 0 Then

        If Me.m_indexRule Is Nothing Then
          Return GH_TreeRules.PathBrackets
        End If

        ' The format string places argument 2, the notation, between the brackets given as
        ' arguments 0 and 1.
        Return GH_TreeRules.PathBrackets & [String].Format("{0}{2}{1}", GH_TreeRules.ItemOpenBracket, GH_TreeRules.ItemCloseBracket, Me.m_indexRule.Notation)

      Else

        Dim pathStrings As New List(Of String)()
        For Each rule As IGH_Rule In Me.m_pathRules
          pathStrings.Add(rule.Notation)
        Next

        Dim itemString As String = String.Empty
        If Me.m_indexRule IsNot Nothing Then
          itemString = [String].Format("{0}{2}{1}", GH_TreeRules.ItemOpenBracket, GH_TreeRules.ItemCloseBracket, Me.m_indexRule.Notation)
        End If

        ' Path notations are joined with ';' inside braces, followed by the item block or an empty
        ' string.
        Return [String].Format("{0}{2}{1}{3}", GH_TreeRules.PathOpenBracket, GH_TreeRules.PathCloseBracket, [String].Join(GH_TreeRules.PathSeparator, pathStrings), itemString)

      End If
    End Function

    ''' <summary>
    ''' Records which comparison prefix ParseNumber stripped, so it can later choose between a
    ''' single number and a one-sided range.
    ''' </summary>
    Private Enum RangeNotation
      Normal
      SmallerThan
      SmallerThanOrEqual
      LargerThan
      LargerThanOrEqual
    End Enum

    ''' <summary>
    ''' Raised for every notation error. FromString catches it, along with any other exception, and
    ''' hands its message back instead of throwing.
    ''' </summary>
    Private Class RuleException
      Inherits Exception

      Public Sub New(message As String)
        MyBase.New(message)
      End Sub
      ''' <summary>
      ''' The message is a composite format string filled from data. Callers here pass bracket
      ''' characters as format arguments rather than writing them into the message.
      ''' </summary>
      Public Sub New(message As String, ParamArray data As Object())
        MyBase.New([String].Format(message, data))
      End Sub

    End Class

#Region "static"

    Public Const OrOperator As Char = "|"c
    Public Const AndOperator As Char = "&"c
    Public Const NotOperator As Char = "!"c

    Public Const RangeSymbol As Char = "~"c     'X to Y
    Public Const Separator As Char = ","c
    Public Const SequenceSymbol As Char = "."c  'X to (X+1) to (X+2)... to Y
    ''' <summary>
    ''' ProcessRuleString turns a single ellipsis character into this three-dot code.
    ''' </summary>
    Public Const SequenceCode As String = "..." 'same symbol, three times

    Public Const PathSeparator As Char = ";"c
    Public Const AnyNumberSymbol As Char = "?"c
    Public Const AnyNumbersSymbol As Char = "*"c

    Public Const PathOpenBracket As Char = "{"c
    Public Const PathCloseBracket As Char = "}"c

    Public Const ItemOpenBracket As Char = "["c
    Public Const ItemCloseBracket As Char = "]"c

    Public Const RuleOpenBracket As Char = "("c
    Public Const RuleCloseBracket As Char = ")"c

    ''' <summary>
    ''' Spaced pairs used in error messages and, for PathBrackets, in ToString when there are no
    ''' path rules.
    ''' </summary>
    Public Const PathBrackets As String = PathOpenBracket & " " & PathCloseBracket
    Public Const ItemBrackets As String = ItemOpenBracket & " " & ItemCloseBracket
    Public Const RuleBrackets As String = RuleOpenBracket & " " & RuleCloseBracket

    ''' <summary>
    ''' Every character left after keyword replacement and whitespace removal must be in this set.
    ''' Letters are absent, so any word not replaced is rejected.
    ''' </summary>
    Public Const AllowedChars As String = "0123456789-|~&!,.;?*{}[]()<>="

    ''' <summary>
    ''' Shared by all callers and keyed by both raw and normalised text. Entries are only ever
    ''' added, so instances returned by FromString are shared between callers.
    ''' </summary>
    Private Shared ReadOnly PatternTable As New SortedDictionary(Of String, GH_TreeRules)

    ''' <summary>
    ''' Returns Nothing without a message for blank input, and Nothing with message set for any
    ''' parse failure. Exceptions do not escape. For example, "{0;1}[2]" yields two path rules and
    ''' an item rule.
    ''' </summary>
    Public Shared Function FromString(text As String, Optional ByRef message As String = Nothing) As GH_TreeRules

      ' Cleared first so a cache hit or blank input leaves no stale text from the caller's
      ' variable.
      message = Nothing
      Dim originalText As String = text
      If String.IsNullOrWhiteSpace(text) Then Return Nothing

      Try

        ' The first lookup uses the raw text, so repeating identical input skips normalisation
        ' entirely.
        If PatternTable.ContainsKey(text) Then Return PatternTable(text)

        text = ProcessRuleString(text)
        ' The second lookup catches different spellings that normalise alike. For example, "{0 to
        ' 3}" becomes "{0~3}".
        If PatternTable.ContainsKey(text) Then Return PatternTable(text)

        Dim pathStrings As String() = Nothing
        Dim itemString As String = Nothing
        ' GetPathFragments throws unless a non-empty brace block exists, so pathStrings has at
        ' least one element here.
        GetPathFragments(text, pathStrings)
        GetItemFragment(text, itemString)

        Dim pRules As New List(Of IGH_Rule)
        For Each rule_str In pathStrings
          Dim rule As IGH_Rule = ParseRule(rule_str)
          If rule Is Nothing Then Throw New RuleException("Rule notation was violated in an unhandled manner")
          pRules.Add(rule)
        Next

        Dim iRule As IGH_Rule = Nothing
        ' An empty "[]" leaves itemString Nothing and gives no item rule, the same as omitting the
        ' block.
        If Not String.IsNullOrWhiteSpace(itemString) Then
          iRule = ParseRule(itemString)
        End If

        Dim pattern As New GH_TreeRules(pRules, iRule)

        ' Both lookups above missed, so neither Add meets an existing key. The raw key is added
        ' only when it differs from the normalised one, so both spellings map to one instance.
        PatternTable.Add(text, pattern)
        If Not originalText.Equals(text, StringComparison.OrdinalIgnoreCase) Then
          PatternTable.Add(originalText, pattern)
        End If
        Return pattern

      Catch ex As Exception

        ' Any exception becomes the message, including overflow from TryParseNumber. Callers must
        ' test the result for Nothing.
        message = ex.Message
        Return Nothing

      End Try

    End Function

    ''' <summary>
    ''' Uppercases the text, swaps keywords for symbols, drops filler words and whitespace, then
    ''' validates in one scan using bracket state flags. Returns the text without round brackets, so
    ''' "{0 and (1)}" becomes "{0&amp;1}".
    ''' </summary>
    Private Shared Function ProcessRuleString(ruleString As String) As String

      Dim text As String = ruleString.ToUpperInvariant()

      'Simple replacements
      text = text.Replace("AND", GH_TreeRules.AndOperator)
      ' Keywords are replaced as substrings wherever they occur, so they need not stand alone;
      ' "0TO3" becomes "0~3".
      text = text.Replace("OR", GH_TreeRules.OrOperator)
      text = text.Replace("NOT", GH_TreeRules.NotOperator)
      text = text.Replace("TO", GH_TreeRules.RangeSymbol)
      text = text.Replace("ANY", GH_TreeRules.AnyNumberSymbol)
      text = text.Replace("ALL", GH_TreeRules.AnyNumbersSymbol)

      'Irrelevant stuff
      text = text.Replace("BUT", [String].Empty)
      ' Filler words are deleted outright. "either 0 or 1" becomes "0|1": OR is replaced first,
      ' then EITHER is removed, then the spaces.
      text = text.Replace("ALSO", [String].Empty)
      text = text.Replace("ELSE", [String].Empty)
      text = text.Replace("EITHER", [String].Empty)

      text = text.Replace("…", GH_TreeRules.SequenceCode)

      'Strip any spaces
      text = text.Replace(" "c, [String].Empty)
      text = text.Replace(vbTab, [String].Empty)

      ' Input made only of filler words and spaces ends here, e.g. "but also".
      If String.IsNullOrWhiteSpace(text) Then
        Throw New RuleException("Rule string has no meaningful content: '{0}'", ruleString)
      End If

      ' The flags track which block is open. The counts allow at most one brace block and one
      ' square block, while round blocks may repeat.
      Dim insideBrace As Boolean = False
      Dim insideSquare As Boolean = False
      Dim insideRound As Boolean = False
      Dim countBrace As Integer = 0
      Dim countSquare As Integer = 0
      Dim countRound As Integer = 0
      Dim previous As Char = ControlChars.NullChar

      For Each character As Char In text

        If Not GH_TreeRules.AllowedChars.Contains(character) Then
          Throw New RuleException("Char '{0}' is not a recognized rule notation symbol", character)
        End If

        ' Tested before the current character updates the flags, so a closing bracket still counts
        ' as inside its block. Once a block closes, only '{' or '[' may follow.
        If character <> GH_TreeRules.PathOpenBracket AndAlso character <> GH_TreeRules.ItemOpenBracket AndAlso Not insideBrace AndAlso Not insideSquare Then
          Throw New RuleException("Rule notation disallows the use of any symbol outside of '{0}' or '{1}' blocks", GH_TreeRules.PathBrackets, GH_TreeRules.ItemBrackets)
        End If

        Select Case character

          Case GH_TreeRules.PathOpenBracket
            If insideBrace Then
              Throw New RuleException("Rule notation allows the use of only one '{0}'", character)
            ElseIf insideSquare Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.ItemBrackets)
            ElseIf insideRound Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.RuleBrackets)
            Else
              insideBrace = True
              countBrace += 1
              If countBrace > 1 Then
                Throw New RuleException("Rule notation disallows the use of more than one '{0}' block", GH_TreeRules.PathBrackets)
              End If
            End If

          Case GH_TreeRules.ItemOpenBracket
            If insideBrace Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.PathBrackets)
            ElseIf insideRound Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.RuleBrackets)
            ElseIf insideSquare Then
              Throw New RuleException("Rule notation disallows the nesting of '{0}' braces", character)
            Else
              insideSquare = True
              countSquare += 1
              If countSquare > 1 Then
                Throw New RuleException("Rule notation disallows the use of more than one '{0}' block", GH_TreeRules.ItemBrackets)
              End If
            End If

          ' Round brackets are grouping marks inside either block that never nest. They are
          ' stripped after validation and have no effect on parsing.
          Case GH_TreeRules.RuleOpenBracket
            If insideRound Then
              Throw New RuleException("Rule notation disallows the nesting of '{0}' brackets", character)
            ElseIf Not insideBrace AndAlso Not insideSquare Then
              Throw New RuleException("Rule notation only allows usage of '{0}' inside '{1}' or '{2}' blocks", character, GH_TreeRules.PathBrackets, GH_TreeRules.ItemBrackets)
            Else
              insideRound = True
              countRound += 1
            End If

          Case GH_TreeRules.PathCloseBracket
            ' previous holds the prior character, so "{}" is caught here as an empty block.
            If previous = GH_TreeRules.PathOpenBracket Then
              Throw New RuleException("Rule notation disallows the usage of empty '{0}' blocks", GH_TreeRules.PathBrackets)
            ElseIf Not insideBrace Then
              Throw New RuleException("Rule notation demands that every '{0}' is preceded by a '{1}'", character, GH_TreeRules.PathOpenBracket)
            Else
              insideBrace = False
            End If

          Case GH_TreeRules.RuleCloseBracket
            If previous = GH_TreeRules.RuleOpenBracket Then
              Throw New RuleException("Rule notation disallows the usage of empty '{0}' blocks", GH_TreeRules.RuleBrackets)
            ElseIf Not insideRound Then
              Throw New RuleException("Rule notation demands that every '{0}' is preceded by a '{1}'", character, GH_TreeRules.RuleOpenBracket)
            Else
              insideRound = False
            End If

          ' Square blocks have no emptiness check, so "[]" passes and later means no item rule.
          Case GH_TreeRules.ItemCloseBracket
            If Not insideSquare Then
              Throw New RuleException("Rule notation demands that every '{0}' is preceded by a '{1}'", character, GH_TreeRules.ItemOpenBracket)
            Else
              insideSquare = False
            End If

          ' The consecutive check rejects "{0;;1}". A ';' outside braces, or inside round or
          ' square brackets, also fails.
          Case GH_TreeRules.PathSeparator
            If previous = GH_TreeRules.PathSeparator Then
              Throw New RuleException("Rule notation disallows the use of consecutive '{0}' separators", character)
            ElseIf Not insideBrace Then
              Throw New RuleException("Rule notation demands that every '{0}' is inside a '{1}' block", character, GH_TreeRules.PathBrackets)
            ElseIf insideRound Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.RuleBrackets)
            ElseIf insideSquare Then
              Throw New RuleException("Rule notation disallows the usage of '{0}' inside a '{1}' block", character, GH_TreeRules.ItemBrackets)
            End If

          ' Commas may appear in either block; only doubled commas are rejected here.
          Case GH_TreeRules.Separator
            If previous = GH_TreeRules.Separator Then
              Throw New RuleException("Rule notation disallows the use of consecutive '{0}' separators", character)
            End If

          ' '&' and '|' are barred inside round brackets, so those brackets cannot group boolean
          ' sub-expressions.
          Case GH_TreeRules.AndOperator
            If previous = GH_TreeRules.AndOperator Then
              Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
            ElseIf previous = GH_TreeRules.OrOperator Then
              Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
            ElseIf insideRound Then
              Throw New RuleException("Rule notation disallows the usage of 'and' operators inside a '{0}' block", GH_TreeRules.RuleBrackets)
            End If

          Case GH_TreeRules.OrOperator
            If previous = GH_TreeRules.AndOperator Then
              Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
            ElseIf previous = GH_TreeRules.OrOperator Then
              Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
            ElseIf insideRound Then
              Throw New RuleException("Rule notation disallows the usage of 'or' operators inside a '{0}' block", GH_TreeRules.RuleBrackets)
            End If

        End Select

        previous = character
      Next

      ' Unclosed brace or square blocks are not checked here. GetPathFragments and GetItemFragment
      ' raise those errors later.
      If insideRound Then
        Throw New RuleException("Rule notation demands that every '{0}' is followed by a closing '{1}'", GH_TreeRules.RuleOpenBracket, GH_TreeRules.RuleCloseBracket)
      End If

      If countRound > 0 Then
        text = text.Replace(GH_TreeRules.RuleOpenBracket, [String].Empty)
        text = text.Replace(GH_TreeRules.RuleCloseBracket, [String].Empty)
      End If

      Return text

    End Function

    ''' <summary>
    ''' Returns the ';'-separated pieces between the first '{' and the first '}'. "{0;1~3}[2]" gives
    ''' "0" and "1~3". With a brace missing, an index is -1 and the loop never runs, so the
    ''' empty-rule error follows.
    ''' </summary>
    Private Shared Sub GetPathFragments(text As String, ByRef fragments As String())

      fragments = Nothing

      Dim idxOpen As Integer = text.IndexOf(GH_TreeRules.PathOpenBracket)
      Dim idxClose As Integer = text.IndexOf(GH_TreeRules.PathCloseBracket)
      Dim pathFragments As New List(Of String)()
      Dim buffer As New System.Text.StringBuilder()

      'Gather path content
      For i As Integer = idxOpen + 1 To idxClose - 1
        Dim character As Char = text.Chars(i)

        ' An empty buffer at a separator means a leading ';' in the block.
        If character = GH_TreeRules.PathSeparator Then
          If buffer.Length = 0 Then
            Throw New RuleException("Rule notation disallows empty rules")
          Else
            pathFragments.Add(buffer.ToString())
            buffer.Clear()
          End If
        Else
          buffer.Append(character)
        End If
      Next

      ' The last piece has no trailing ';' and is flushed here; a trailing ';' leaves the buffer
      ' empty and throws.
      If buffer.Length = 0 Then
        Throw New RuleException("Rule notation disallows empty rules")
      Else
        pathFragments.Add(buffer.ToString())
      End If

      fragments = pathFragments.ToArray()
    End Sub

    ''' <summary>
    ''' Takes the text between the first '[' and the first ']', or Nothing when there is no block or
    ''' it is "[]". For "{0}[1,2]", idxOpen is 3 and idxClose is 7, so the fragment is "1,2".
    ''' </summary>
    Private Shared Sub GetItemFragment(text As String, ByRef fragment As String)

      fragment = Nothing

      Dim idxOpen As Integer = text.IndexOf(GH_TreeRules.ItemOpenBracket)
      Dim idxClose As Integer = text.IndexOf(GH_TreeRules.ItemCloseBracket)
      If idxOpen < 0 AndAlso idxClose < 0 Then Exit Sub
      If idxOpen + 1 = idxClose Then Exit Sub 'Allow []

      ' Requires '[' past position 0 and a non-empty interior. A '[' without ']' gives idxClose -1
      ' and lands in the error branch.
      If idxOpen > 0 AndAlso idxClose > idxOpen + 1 Then
        fragment = text.Substring(idxOpen + 1, idxClose - idxOpen - 1)
      Else
        Throw New RuleException("Rule notation demands that every '{0}' is followed by a closing '{1}'", GH_TreeRules.ItemOpenBracket, GH_TreeRules.ItemCloseBracket)
      End If

    End Sub

    ''' <summary>
    ''' Splits a rule on '&amp;' and '|' into operand texts and the operators between them.
    ''' "0&amp;!1|2" gives "0", "!1", "2" and "&amp;", "|". operators stays Nothing when there are
    ''' none.
    ''' </summary>
    Private Shared Sub GetRuleFragments(text As String, ByRef rules As String(), ByRef operators As String())

      rules = Nothing
      operators = Nothing
      If [String].IsNullOrWhiteSpace(text) Then
        Throw New RuleException("Rule notation disallows empty elements")
      End If

      Dim rulesList As New List(Of String)()
      Dim operatorsList As New List(Of String)()
      Dim buffer As New System.Text.StringBuilder()

      For i As Integer = 0 To text.Length - 1

        Dim character As Char = text.Chars(i)

        If character = GH_TreeRules.AndOperator OrElse _
                  character = GH_TreeRules.OrOperator Then

          ' An operator at index 0 has no left operand. Later, an empty buffer means two operators
          ' in a row.
          If i = 0 Then
            Throw New RuleException("Rule notation disallows the usage of 'and'/'or' operators at the start of a rule")
          ElseIf buffer.Length = 0 Then
            Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
          Else
            rulesList.Add(buffer.ToString())
            operatorsList.Add(character)
            buffer.Clear()
          End If

        Else
          buffer.Append(character)
        End If

      Next

      ' A trailing operator leaves the buffer empty here.
      If buffer.Length = 0 Then
        Throw New RuleException("Rule notation disallows the usage of consecutive 'and'/'or' operators")
      Else
        rulesList.Add(buffer.ToString())
      End If

      If rulesList.Count <> operatorsList.Count + 1 Then
        Throw New RuleException("Rule notation demands that the number of 'and'/'or' operators is one less than the number of rules")
      End If

      rules = rulesList.ToArray()
      If (operatorsList.Count > 0) Then
        operators = operatorsList.ToArray()
      End If

    End Sub

    ''' <summary>
    ''' Dispatches on content: exact "?" or "*" first, then '&amp;'/'|', then '...', '~' and ',' in
    ''' that order, and otherwise a single number. So "0,2,...,8" is a sequence despite its commas.
    ''' </summary>
    Private Shared Function ParseRule(text As String) As IGH_Rule

      If [String].IsNullOrEmpty(text) Then
        Throw New RuleException("Rule notation disallows empty rules")
      End If

      ' An operand that is exactly "?" or "*", even inside an '&'/'|' expression, becomes a
      ' wildcard. Mixed with other characters these symbols fail numeric parsing later.
      Select Case text
        Case GH_TreeRules.AnyNumberSymbol
          Return New GH_RuleAnyNumber()
        Case GH_TreeRules.AnyNumbersSymbol
          Return New GH_RuleAnyNumbers()
      End Select

      Dim ruleTexts As String() = Nothing
      Dim operatorTexts As String() = Nothing
      GH_TreeRules.GetRuleFragments(text, ruleTexts, operatorTexts)

      If operatorTexts IsNot Nothing AndAlso operatorTexts.Length > 0 Then
        Return GH_TreeRules.ParseComplex(ruleTexts, operatorTexts)
      ElseIf text.Contains(GH_TreeRules.SequenceCode) Then
        Return GH_TreeRules.ParseSequence(text)
      ElseIf text.Contains(GH_TreeRules.RangeSymbol) Then
        Return GH_TreeRules.ParseRange(text)
      ElseIf text.Contains(GH_TreeRules.Separator) Then
        Return GH_TreeRules.ParseGroup(text)
      Else
        Return GH_TreeRules.ParseNumber(text)
      End If
    End Function

    ''' <summary>
    ''' A '!' anywhere negates the range. Negative limits clamp to 0 and reversed bounds are
    ''' swapped, so "!5~2" gives 2..5 negated and "3~3" collapses to a single-number rule.
    ''' </summary>
    Private Shared Function ParseRange(text As String) As IGH_Rule

      Dim negate As Boolean = text.Contains(GH_TreeRules.NotOperator)
      text = text.Replace(GH_TreeRules.NotOperator, [String].Empty)

      ' RemoveEmptyEntries means "~5" or "5~" gives one limit, and "1~2~3" gives three; both fail
      ' the count check.
      Dim limits As String() = text.Split(New Char() {GH_TreeRules.RangeSymbol}, StringSplitOptions.RemoveEmptyEntries)
      If limits.Length <> 2 Then
        Throw New RuleException("Rule notation demands that a range is defined by two integers only: 'A to B'")
      End If

      Dim minimum As Integer = -1
      Select Case limits(0).ToUpperInvariant()
        Case "MIN", "MINIMUM", "MINVALUE" : minimum = 0
        Case "MAX", "MAXIMUM", "MAXVALUE" : minimum = Integer.MaxValue
        Case "INFINITY", "INF" : minimum = Integer.MaxValue
        Case Else
          If Not TryParseNumber(limits(0), minimum) Then
            Throw New RuleException("Invalid number encountered in range notation: {0}", limits(0))
          End If
      End Select

      Dim maximum As Integer = -1
      Select Case limits(1).ToUpperInvariant()
        Case "MIN", "MINIMUM", "MINVALUE" : maximum = 0
        Case "MAX", "MAXIMUM", "MAXVALUE" : maximum = Integer.MaxValue
        Case "INFINITY", "INF" : maximum = Integer.MaxValue
        Case Else
          If Not TryParseNumber(limits(1), maximum) Then
            Throw New RuleException("Invalid number encountered in range notation: {0}", limits(1))
          End If
      End Select

      ' Clamping turns "-4~2" into 0..2 instead of rejecting the negative limit.
      minimum = Math.Max(0, minimum)
      maximum = Math.Max(0, maximum)

      ' Equal bounds become a single-number rule, except when both are Integer.MaxValue, which
      ' throws.
      If minimum = maximum Then
        If minimum = Integer.MaxValue AndAlso maximum = Integer.MaxValue Then
          Throw New RuleException("Invalid range notation: {0}infinity-infinity{1}", GH_TreeRules.RuleOpenBracket, GH_TreeRules.RuleCloseBracket)
        Else
          Return New GH_RuleNumber(minimum, negate)
        End If
      End If

      If minimum < maximum Then
        Return New GH_RuleRange(minimum, maximum, negate)
      End If
      Return New GH_RuleRange(maximum, minimum, negate)

    End Function

    ''' <summary>
    ''' Parses a comma list of non-negative integers, e.g. "1,3,5". A '!' anywhere negates the whole
    ''' group. A trailing comma is ignored by RemoveEmptyEntries, and a single entry becomes a
    ''' number rule.
    ''' </summary>
    Private Shared Function ParseGroup(text As String) As IGH_Rule

      Dim negate As Boolean = text.Contains(GH_TreeRules.NotOperator)
      text = text.Replace(GH_TreeRules.NotOperator, [String].Empty)

      Dim numberTexts As String() = text.Split(New Char() {GH_TreeRules.Separator}, StringSplitOptions.RemoveEmptyEntries)
      Dim numbers As New List(Of Integer)()

      For i As Integer = 0 To numberTexts.Length - 1
        Dim number As Integer = -1
        If TryParseNumber(numberTexts(i), number) Then
          ' Unlike ParseRange, which clamps, negatives are rejected here.
          If number < 0 Then
            Throw New RuleException("Rule notation disallows the usage of negative numbers")
          Else
            numbers.Add(number)
          End If
        Else
          Throw New RuleException("Rule notation disallows the usage of non-numerals in groups: {0}", numberTexts(i))
        End If
      Next

      If numbers.Count = 0 Then
        Throw New RuleException("Rule notation disallows the usage of empty sub-rules")
      ElseIf numbers.Count = 1 Then
        Return New GH_RuleNumber(numbers(0), negate)
      End If

      Return New GH_RuleGroup(numbers, negate)

    End Function

    ''' <summary>
    ''' Numbers before the '...' element are the seed values, and a number after it is the upper
    ''' limit; with none, the limit is Integer.MaxValue. "0,2,...,10" gives seeds 0 and 2 with limit
    ''' 10.
    ''' </summary>
    Private Shared Function ParseSequence(text As String) As IGH_Rule

      Dim negate As Boolean = text.Contains(GH_TreeRules.NotOperator)
      text = text.Replace(GH_TreeRules.NotOperator, [String].Empty)

      Dim textNumbers As String() = text.Split(New Char() {GH_TreeRules.Separator}, StringSplitOptions.RemoveEmptyEntries)
      Dim numbers As New List(Of Integer)()
      Dim endSeen As Boolean = False
      Dim max As Integer = Integer.MaxValue

      For i As Integer = 0 To textNumbers.Length - 1

        ' An element containing "..." is skipped whole, so digits attached to it as in "2...10"
        ' are dropped. The limit must be its own comma-separated element.
        If textNumbers(i).Contains(GH_TreeRules.SequenceCode) Then
          endSeen = True
          Continue For
        End If

        Dim number As Integer = -1
        If TryParseNumber(textNumbers(i), number) Then
          If number < 0 Then
            Throw New RuleException("Rule notation disallows the use of negative numbers in sequences")
          ElseIf endSeen Then
            max = number
            ' Any element after the limit throws, so at most one may follow "...".
            If i < textNumbers.Length - 1 Then
              Throw New RuleException("Rule notation disallows the use of more than one sequence limit")
            End If
          Else
            numbers.Add(number)
          End If
        Else
          Throw New RuleException("Rule notation demands the use of numerals in sequences: {0}", textNumbers(i))
        End If

      Next

      Return New GH_RuleSequence(numbers, max, negate)

    End Function

    ''' <summary>
    ''' Parses each operand recursively and maps operator i-1 to the link between operands i-1 and
    ''' i, so ops ends one shorter than rules. Operands contain no '&amp;' or '|', so recursion
    ''' never comes back here.
    ''' </summary>
    Private Shared Function ParseComplex(ruleTexts As String(), operatorTexts As String()) As IGH_Rule

      Dim rules As New List(Of IGH_Rule)()
      Dim ops As New List(Of GH_RuleOperator)()

      For i As Integer = 0 To ruleTexts.Length - 1
        Dim rule As IGH_Rule = GH_TreeRules.ParseRule(ruleTexts(i))
        rules.Add(rule)

        If i = 0 Then Continue For

        ' op is a String compared with Char constants; the Char widens to a one-character string,
        ' so "&" matches.
        Dim op As String = operatorTexts(i - 1)
        Select Case op
          Case GH_TreeRules.AndOperator
            ops.Add(GH_RuleOperator.Conjunction)
          Case GH_TreeRules.OrOperator
            ops.Add(GH_RuleOperator.Disjunction)
          Case Else
            Throw New RuleException("Unknown rule operator: {0}", operatorTexts(i - 1))
        End Select
      Next

      Return New GH_RuleComplex(rules, ops)
    End Function

    ''' <summary>
    ''' Parses one number with an optional '&lt;', '&lt;=', '&gt;' or '&gt;=' prefix and an optional
    ''' '!'. The two-character prefixes are tested first so "&lt;=" is not taken as '&lt;'. "&lt;3"
    ''' gives 0..2 and "&gt;=4" gives 4..Integer.MaxValue.
    ''' </summary>
    Private Shared Function ParseNumber(text As String) As IGH_Rule

      Dim negate As Boolean = text.Contains(GH_TreeRules.NotOperator)
      text = text.Replace(GH_TreeRules.NotOperator, [String].Empty)

      ' Replace removes every occurrence, so a result shorter than u minus the prefix length means
      ' the operator appeared again.
      Dim u As Integer = text.Length
      Dim notation As RangeNotation = RangeNotation.Normal

      If text.StartsWith("<=") Then
        notation = RangeNotation.SmallerThanOrEqual
        text = text.Replace("<=", [String].Empty)
        ' "<=5" has length 3 and leaves "5" of length 1, which equals 3-2 and passes. "<=5<=" also
        ' leaves length 1, which is less than 5-2 and throws.
        If text.Length < u - 2 Then Throw New RuleException("Rule notation only allows a single occurance of '<='")
      ElseIf text.StartsWith(">=") Then
        notation = RangeNotation.LargerThanOrEqual
        text = text.Replace(">=", [String].Empty)
        If text.Length < u - 2 Then Throw New RuleException("Rule notation only allows a single occurance of '>='")
      ElseIf text.StartsWith("<") Then
        notation = RangeNotation.SmallerThan
        text = text.Replace("<", [String].Empty)
        If text.Length < u - 1 Then Throw New RuleException("Rule notation only allows a single occurance of '<'")
      ElseIf text.StartsWith(">") Then
        notation = RangeNotation.LargerThan
        text = text.Replace(">", [String].Empty)
        If text.Length < u - 1 Then Throw New RuleException("Rule notation only allows a single occurance of '>'")
      End If

      Dim number As Integer = -1
      ' A comparison sign left elsewhere, as in "5<", or a stray '=' fails numeric parsing here.
      If Not TryParseNumber(text, number) Then
        Throw New RuleException("Rule notation demands the use of numerals: {0}", text)
      ElseIf number < 0 Then
        Throw New RuleException("Rule notation demands positive integers: {0}", text)
      End If

      Select Case notation
        Case RangeNotation.SmallerThan : Return New GH_RuleRange(0, number - 1, negate)
        Case RangeNotation.SmallerThanOrEqual : Return New GH_RuleRange(0, number, negate)
        ' Integer.MaxValue as the upper bound stands for an open-ended range.
        Case RangeNotation.LargerThan : Return New GH_RuleRange(number + 1, Integer.MaxValue, negate)
        Case RangeNotation.LargerThanOrEqual : Return New GH_RuleRange(number, Integer.MaxValue, negate)
        Case Else : Return New GH_RuleNumber(number, negate)
      End Select

    End Function

    ''' <summary>
    ''' Tries an exact integer first, then a floating-point parse rounded by Convert.ToInt32, which
    ''' rounds halves to even: "2.5" gives 2 and "3.5" gives 4. Values beyond the Int32 range make
    ''' Convert throw OverflowException, which FromString turns into a message.
    ''' </summary>
    Private Shared Function TryParseNumber(text As String, ByRef number As Integer) As Boolean
      If Int32.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then Return True

      Dim x As Double
      If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, x) Then
        number = Convert.ToInt32(x)
        Return True
      End If
      Return False
    End Function

#End Region

    Public ReadOnly Property PathRuleCount As Integer
      Get
        Return Me.m_pathRules.Count
      End Get
    End Property

    Public ReadOnly Property HasPathRules As Boolean
      Get
        Return Me.PathRuleCount > 0
      End Get
    End Property

    Public ReadOnly Property HasItemRule As Boolean
      Get
        Return Me.m_indexRule IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Linear scan of the path rules by Kind. It lets the public Apply skip the length check when
    ''' '*' is present.
    ''' </summary>
    Private Function ContainsRule(rule As GH_RuleKind) As Boolean
      For Each pathRule As IGH_Rule In Me.m_pathRules
        If pathRule.Kind = rule Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' The path is tested first, and the index only when the path matches. With no item rule, any
    ''' index passes.
    ''' </summary>
    Public Function Apply(path As GH_Path, index As Integer) As Boolean
      If Not Me.Apply(path) Then
        Return False
      End If
      If Me.m_indexRule Is Nothing Then
        Return True
      Else
        Return Me.m_indexRule.Apply(index)
      End If
    End Function

    ''' <summary>
    ''' Shortcuts: a null path never matches, no rules match only the empty path, a lone '?' matches
    ''' any one-element path, and a lone '*' matches every path, including an empty one.
    ''' </summary>
    Public Function Apply(path As GH_Path) As Boolean

      If path Is Nothing Then
        Return False
      ElseIf Me.m_pathRules.Count = 0 Then

        Return path.Length = 0

      ElseIf Me.m_pathRules.Count = 1 Then

        Select Case Me.m_pathRules(0).Kind
          Case GH_RuleKind.AnyNumber : Return path.Length = 1
          Case GH_RuleKind.AnyNumbers : Return True
        End Select

      End If

      ' Without '*', each rule consumes exactly one element, so the lengths must be equal; {0;?}
      ' rejects a three-element path without recursing.
      If Not Me.ContainsRule(GH_RuleKind.AnyNumbers) AndAlso Me.m_pathRules.Count <> path.Length Then Return False
      Return Me.Apply(path, 0, 0)

    End Function

    ''' <summary>
    ''' Recursive matcher with backtracking. pathIndex is the next unconsumed element and ruleIndex
    ''' the next unused rule, and a match needs both used up together.
    ''' </summary>
    Private Function Apply(path As GH_Path, pathIndex As Integer, ruleIndex As Integer) As Boolean

      If ruleIndex >= Me.m_pathRules.Count Then

        '1) Path exhausted and rules exhausted -> That's a match.
        If pathIndex >= path.Length Then
          Return True
        Else
          '2) Path not exhausted, but rules exhausted -> That's a fail.
          Return False
        End If

      Else

        Dim rule As IGH_Rule = Me.m_pathRules(ruleIndex)

        If rule.Kind = GH_RuleKind.AnyNumbers Then

          If ruleIndex = Me.m_pathRules.Count - 1 Then

            '3) * as last rule -> Always a match.
            Return True

          Else

            '4) * as an intermediate rule -> Check all options on path, and bail at the first match.
            Do
              ' The first attempt keeps pathIndex, so '*' may match zero elements, and each retry
              ' lets it absorb one more. For rules {0;*;5} and path {0;3;4;5}, rule 5 is tried
              ' against 3, then 4, then 5, which matches and ends both.
              If Me.Apply(path, pathIndex, ruleIndex + 1) Then Return True
              pathIndex += 1
            Loop While pathIndex < path.Length
            Return False

          End If

        Else

          '5) Path not exhausted but rule is not AnyNumbers -> Check this rule, then iterate.
          If pathIndex >= path.Length Then
            ' A rule left over after the path ends means the path is too short.
            Return False
          ElseIf Not rule.Apply(path(pathIndex)) Then
            Return False
          Else
            ' Success here consumes one element and one rule, then continues with the rest.
            Return Me.Apply(path, pathIndex + 1, ruleIndex + 1)
          End If

        End If

      End If

    End Function

  End Class

End Namespace
