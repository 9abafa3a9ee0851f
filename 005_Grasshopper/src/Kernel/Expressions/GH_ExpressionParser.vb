' Turns text expressions into GH_Variant values in two phases: a tokenizer, then an evaluator that
' computes while it parses. The tokenizer runs character solvers for quoted strings and numbers,
' then a small state table for names, whitespace, punctuation and operators. It produces a queue
' of symbols that is cached on the instance. The recursive-descent levels then consume a copy of
' that queue, from lowest to highest precedence, applying operators, functions, variables and
' built-in constants as they go. A string must be cached (CacheSymbols or Evaluate(String)) before
' the parameterless Evaluate has anything to run. The function table is shared by all instances,
' while operators, variables and the cached symbols belong to each instance.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Expressions.Functions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions
  ''' <summary>
  ''' Callers tokenize once and can then evaluate the cached symbols many times, for example after
  ''' changing variables with AddVariable.
  ''' </summary>
  Public Class GH_ExpressionParser
    ''' <summary>
    ''' Transition table of the tokenizer state machine: the row is the current lexer state minus
    ''' one and the column is the character class minus one. The value read is the next state, and
    ''' SolveSymbols acts on states 3, 5, 6 and 7.
    ''' </summary>
    Private m_state As Byte(,)
    ''' <summary>
    ''' Lookup string whose character index, plus three, gives the tokenizer column for a character;
    ''' a character missing from it maps to column 2.
    ''' </summary>
    Private m_operator_lut As String
    ''' <summary>
    ''' When False, Evaluate(Queue) swallows any evaluation exception and returns an empty variant
    ''' instead of throwing.
    ''' </summary>
    Private m_throwexceptions As Boolean = True

    ''' <summary>
    ''' Cached token queue filled by CacheSymbols. Evaluation works on a copy, so this queue keeps
    ''' its contents between Evaluate calls.
    ''' </summary>
    Private m_symbols As Queue(Of GH_ParserSymbol)
    ''' <summary>
    ''' Shared across all parser instances and keyed by upper-cased function name, so function
    ''' lookups ignore case.
    ''' </summary>
    Private Shared m_functions As SortedList(Of String, IGH_ParserFunction)
    ''' <summary>
    ''' Per-instance operator table. The same symbol can appear twice with different precedence
    ''' levels ("-" and "+" as binary Level1 and as prefix Level4); IsOperator separates them by
    ''' level.
    ''' </summary>
    Private m_operators As New List(Of GH_ParserOperator)
    ''' <summary>
    ''' The case-insensitive comparer lets "X" and "x" address the same entry, which
    ''' Resolve_Variable relies on when it looks up the upper-cased token.
    ''' </summary>
    Private m_variables As New SortedDictionary(Of String, GH_Variant)(New OrdinalIgnoreCaseComparer)

#Region "Constructors"
    ''' <summary>
    ''' The operator lookup string is built from m_operators, so Init_OperatorLUT must run after
    ''' Init_Operators.
    ''' </summary>
    Public Sub New()
      Init_Functions()
      Init_Operators()
      Init_FSMachine()
      Init_OperatorLUT()
    End Sub
    ''' <summary>
    ''' Chains to the default constructor, so all tables are built before the exception flag is
    ''' overridden.
    ''' </summary>
    Public Sub New(ByVal bThrowExceptions As Boolean)
      Me.New()

      m_throwexceptions = bThrowExceptions
    End Sub
#End Region

#Region "Init methods"
    ''' <summary>
    ''' Removes all user variables; built-in constants such as PI are still resolved by
    ''' Resolve_Variable.
    ''' </summary>
    Public Sub ClearVariables()
      m_variables.Clear()
    End Sub

    ''' <summary>
    ''' Drops the cached tokens. A later parameterless Evaluate then passes Nothing down, and the
    ''' queue copy in Evaluate_Internal fails on it.
    ''' </summary>
    Public Sub ClearSymbols()
      m_symbols = Nothing
    End Sub

    ''' <summary>
    ''' Builds the shared function table only once, on the first construction; later instances reuse
    ''' the same SortedList.
    ''' </summary>
    Private Sub Init_Functions()
      If (m_functions Is Nothing) Then
        Dim al As List(Of IGH_ParserFunction) = New List(Of IGH_ParserFunction)() From {
          New FunctionAbsolute(),
          New FunctionArcCosine(),
          New FunctionArcSine(),
          New FunctionArcTangent(),
          New FunctionArcTangent2(),
          New FunctionBase10Logarithm(),
          New FunctionCDbl(),
          New FunctionCeiling(),
          New FunctionCInt(),
          New FunctionConditional(),
          New FunctionCosine(),
          New FunctionDefine(),
          New FunctionDeg(),
          New FunctionDistance(),
          New FunctionDistanceMinkowski(),
          New FunctionExponent(),
          New FunctionFix(),
          New FunctionFloor(),
          New FunctionHyperbolicCosine(),
          New FunctionHyperbolicSine(),
          New FunctionHyperbolicTangent(),
          New FunctionHypotenuse(),
          New FunctionInt(),
          New FunctionLength(),
          New FunctionLogarithm(),
          New FunctionMax(),
          New FunctionMin(),
          New FunctionNAryGeometricMean(),
          New FunctionNAryHarmonicMean(),
          New FunctionNAryMean(),
          New FunctionNAryProduct(),
          New FunctionNArySummation(),
          New FunctionNaturalLogarithm(),
          New FunctionRad(),
          New FunctionRaiseToPower(),
          New FunctionRound(),
          New FunctionSine(),
          New FunctionSquareRoot(),
          New FunctionStringContains(),
          New FunctionStringEndsWith(),
          New FunctionStringFormat(),
          New FunctionStringIndexOf(),
          New FunctionStringLeft(),
          New FunctionStringLowerCase(),
          New FunctionStringReplace(),
          New FunctionStringRight(),
          New FunctionStringStartsWith(),
          New FunctionStringSubString(),
          New FunctionStringUpperCase(),
          New FunctionTangent(),
          New FunctionUnitize()
        }
        ' Keys are upper-cased with the invariant culture to match the upper-casing done in
        ' IsFunction and Calc_Func. A duplicate name would make SortedList.Add throw.
        Dim sortedList As SortedList(Of String, IGH_ParserFunction) = New SortedList(Of String, IGH_ParserFunction)()

        For Each func As IGH_ParserFunction In al
          sortedList.Add(func.Name.ToUpperInvariant(), func)
        Next

        m_functions = sortedList
      End If
    End Sub

    ''' <summary>
    ''' Precedence runs from Level1 (loosest: additive, boolean and comparison operators) through
    ''' Level2 (multiplicative and vector products) and Level3 (power, push and pull) to Level4
    ''' prefix and Level5 postfix operators. Each level is consumed by the matching LevelN method.
    ''' </summary>
    Private Sub Init_Operators()
      Me.m_operators.Clear()
      Me.m_operators.Add(New GH_ParserOperator("Subtract", "-"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Negate a number or vector"))
      Me.m_operators.Add(New GH_ParserOperator("Add", "+"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Enforce a number of vector"))
      Me.m_operators.Add(New GH_ParserOperator("Distance", "↔"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Euclidean distance between two values"))
      Me.m_operators.Add(New GH_ParserOperator("And", "Λ"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Boolean conjunction"))
      Me.m_operators.Add(New GH_ParserOperator("Or", "|"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Boolean disjunction"))
      Me.m_operators.Add(New GH_ParserOperator("Xor", "¿"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Boolean exclusive disjunction"))
      Me.m_operators.Add(New GH_ParserOperator("&", "&"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Concatenation"))
      Me.m_operators.Add(New GH_ParserOperator("=", "="c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Test for equality"))
      Me.m_operators.Add(New GH_ParserOperator("≠", "≠"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Test for inequality"))
      Me.m_operators.Add(New GH_ParserOperator("≈", "≈"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Test for near equality"))
      Me.m_operators.Add(New GH_ParserOperator("<", "<"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Is smaller than"))
      Me.m_operators.Add(New GH_ParserOperator(">", ">"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Is larger than"))
      Me.m_operators.Add(New GH_ParserOperator("≤", "≤"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Is smaller than or equal to"))
      Me.m_operators.Add(New GH_ParserOperator("≥", "≥"c, GH_ParserPrecedence.Level1, GH_OperatorType.Binary, "Is larger than or equal to"))


      Me.m_operators.Add(New GH_ParserOperator("Vector angle", "Θ"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Vector angle"))
      Me.m_operators.Add(New GH_ParserOperator("Dot product", "•"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Vector dot (inner) product"))
      Me.m_operators.Add(New GH_ParserOperator("Cross product", "┴"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Vector cross (outer) product"))
      Me.m_operators.Add(New GH_ParserOperator("Product", "*"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Numeric, or dot, product"))
      Me.m_operators.Add(New GH_ParserOperator("Division", "/"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Division"))
      Me.m_operators.Add(New GH_ParserOperator("Integer division", "\"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Integer division"))
      Me.m_operators.Add(New GH_ParserOperator("Mod", "%"c, GH_ParserPrecedence.Level2, GH_OperatorType.Binary, "Modulus of a number"))

      Me.m_operators.Add(New GH_ParserOperator("Exponent", "^"c, GH_ParserPrecedence.Level3, GH_OperatorType.Binary, "Raise a number to an exponent"))
      Me.m_operators.Add(New GH_ParserOperator("Push", "↑"c, GH_ParserPrecedence.Level3, GH_OperatorType.Binary, "Transform a vector into world coordinates"))
      Me.m_operators.Add(New GH_ParserOperator("Pull", "↓"c, GH_ParserPrecedence.Level3, GH_OperatorType.Binary, "Transform a vector into plane coordinates"))

      ' UnaryOnLeft operators follow their operand and are applied repeatedly by Level5_Prime; for
      ' example "3!²" gives 6, then 36.
      Me.m_operators.Add(New GH_ParserOperator("Factorial", "!"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Factrial of any non-negative integer"))
      Me.m_operators.Add(New GH_ParserOperator("Square", "²"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Square a number or vector"))
      Me.m_operators.Add(New GH_ParserOperator("Cube", "³"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Cube a number or vector"))

      Me.m_operators.Add(New GH_ParserOperator("Degree", "°"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Define an angle in degrees"))

      Me.m_operators.Add(New GH_ParserOperator("XComponent", "α"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Extract the x-component of a vector or plane"))
      Me.m_operators.Add(New GH_ParserOperator("YComponent", "β"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Extract the y-component of a vector or plane"))
      Me.m_operators.Add(New GH_ParserOperator("ZComponent", "γ"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Extract the z-component of a vector or plane"))
      Me.m_operators.Add(New GH_ParserOperator("OComponent", "ο"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Extract the origin of a  plane"))

      ' Prefix forms share their symbol with the binary ones; Level4_Prime asks IsOperator for
      ' Level4 only, so a leading "-" resolves to Negative rather than Subtract.
      Me.m_operators.Add(New GH_ParserOperator("Negative", "-"c, GH_ParserPrecedence.Level4, GH_OperatorType.UnaryOnRight, "Negate a number or vector"))
      Me.m_operators.Add(New GH_ParserOperator("Positive", "+"c, GH_ParserPrecedence.Level4, GH_OperatorType.UnaryOnRight, "Enforce a number or vector"))
      Me.m_operators.Add(New GH_ParserOperator("Not", "¬"c, GH_ParserPrecedence.Level4, GH_OperatorType.UnaryOnRight, "Invert a boolean value"))
      ' The parentheses are registered so their symbols enter the lookup string and are tokenized
      ' as operators. Level6 and Level5_Prime treat them as block markers, not as evaluated
      ' operators.
      Me.m_operators.Add(New GH_ParserOperator("(", "("c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnRight, "Precedence block marker"))
      Me.m_operators.Add(New GH_ParserOperator(")", ")"c, GH_ParserPrecedence.Level5, GH_OperatorType.UnaryOnLeft, "Precedence block marker"))
      ' Sorting uses GH_ParserOperator's own ordering. IsOperator returns the first match in this
      ' order, which matters only when no precedence level is given.
      Me.m_operators.Sort()
    End Sub
    ''' <summary>
    ''' Column numbers depend on index positions: tab is column 3, space column 4, "." column 5, "("
    ''' column 6 and ")" column 7. Operator symbols not already present are appended after these, so
    ''' "-" and "+" appear once even though they are registered twice.
    ''' </summary>
    Private Sub Init_OperatorLUT()
      m_operator_lut = vbTab & " .()"
      For Each op As GH_ParserOperator In m_operators
        If (Not m_operator_lut.Contains(op.m_symbol)) Then
          m_operator_lut &= op.m_symbol
        End If
      Next
    End Sub
    ''' <summary>
    ''' The initial state is 1, and SolveSymbols resets to it after emitting each token.
    ''' </summary>
    Private Sub Init_FSMachine()
      m_state = New Byte(,) {
        {2, 4, 1, 1, 4, 6, 7},
        {2, 3, 3, 3, 3, 3, 3},
        {1, 1, 1, 1, 1, 1, 1},
        {2, 4, 5, 5, 4, 5, 5},
        {1, 1, 1, 1, 1, 1, 1},
        {1, 1, 1, 1, 1, 1, 1},
        {1, 1, 1, 1, 1, 1, 1}
      }
    End Sub

    ''' <summary>
    ''' Shows every registered function in a modal viewer, owned by the Rhino main window unless
    ''' another owner is given. The form is disposed once the dialog closes.
    ''' </summary>
    Public Sub DisplayFunctionList(Optional ByVal wnd As System.Windows.Forms.IWin32Window = Nothing)
      If wnd Is Nothing Then wnd = Win32.MainRhinoWindow()

      Dim view As New GH_ParserFunctionViewer()
      For Each func As IGH_ParserFunction In m_functions.Values
        view.RegisterFunction(func)
      Next

      GH_WindowsFormUtil.CenterFormOnScreen(view, True)
      view.ShowDialog(wnd)
      view.Dispose()
    End Sub
#End Region

#Region "FSM checks"
    Private Shared Function IsDigit(ByVal C As Char) As Boolean
      Return Char.IsDigit(C)
    End Function

    ''' <summary>
    ''' Accepts every character that can continue a numeric token, including sign and exponent
    ''' letters. SolveNumberContinuation then decides whether a sign belongs to an exponent.
    ''' </summary>
    Private Shared Function IsNumeric(ByVal C As Char) As Boolean
      Return C = "."c OrElse C = "-"c OrElse C = "+"c OrElse C = "e"c OrElse C = "E"c OrElse IsDigit(C)
    End Function

    ''' <summary>
    ''' Only the 26 unaccented Latin letters count; for example "é" upper-cases to "É", which is not
    ''' in the list, so it returns False.
    ''' </summary>
    Private Shared Function IsAlpha(ByVal C As Char) As Boolean
      Static chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
      Return chars.IndexOf(Char.ToUpperInvariant(C)) >= 0
    End Function

    Private Shared Function IsValidNameStartChar(ByVal C As Char) As Boolean
      Return IsAlpha(C)
    End Function

    ''' <summary>
    ''' Letters, digits and underscore may continue a name. SolveNumberBeginnings also uses this to
    ''' keep the "2" in "x2" inside the identifier.
    ''' </summary>
    Private Shared Function IsValidNameChar(ByVal C As Char) As Boolean
      Return C = "_"c OrElse IsAlpha(C) OrElse IsDigit(C)
    End Function

    ''' <summary>
    ''' These glyphs are tokenized like name characters, so each becomes an identifier that
    ''' Resolve_Variable maps to a constant.
    ''' </summary>
    Private Shared Function IsValidConstChar(ByVal C As Char) As Boolean
      Static specialchars As String = "πφ¼½¾⅓⅔∞"
      Return specialchars.IndexOf(C) >= 0
    End Function
#End Region

#Region "Variable management"
    ''' <summary>
    ''' A name must start with a letter and continue with letters, digits or underscores; "x_1"
    ''' passes, while "_x" and "1x" fail. AddVariable does not call this check.
    ''' </summary>
    Public Shared Function IsValidVariableName(ByVal name As String) As Boolean
      If (name Is Nothing) Then Return False
      If (name.Length = 0) Then Return False

      If (Not IsValidNameStartChar(name(0))) Then Return False

      For i As Integer = 1 To name.Length - 1
        If (Not IsValidNameChar(name(i))) Then Return False
      Next
      Return True
    End Function

    Public Sub AddVariable(ByVal name As String, ByVal val As Boolean)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Integer)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Double)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Complex)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As String)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Rhino.Geometry.Vector3d)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Rhino.Geometry.Point3d)
      AddVariableEx(name, New GH_Variant(val))
    End Sub
    Public Sub AddVariable(ByVal name As String, ByVal val As Rhino.Geometry.Plane)
      AddVariableEx(name, New GH_Variant(val))
    End Sub

    ''' <summary>
    ''' Remove-then-Add replaces an existing entry under the case-insensitive key instead of letting
    ''' Add throw on a duplicate name.
    ''' </summary>
    Public Sub AddVariableEx(ByVal name As String, ByVal val As GH_Variant)
      m_variables.Remove(name)
      m_variables.Add(name, New GH_Variant(val))
    End Sub
    ''' <summary>
    ''' Unwraps supported Grasshopper goo types by their type id and forwards the inner value to the
    ''' typed AddVariable overloads. Nothing stores an empty variant, and any other type raises
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub AddVariableEx(ByVal name As String, ByVal val As IGH_Goo)
      If (val Is Nothing) Then
        AddVariableEx(name, New GH_Variant())
      Else
        Dim id As Guid = GetTypeId(val.GetType())
        If (id = GH_TypeLib.id_gh_bool) Then
          AddVariable(name, CType(val, GH_Boolean).Value)
        ElseIf (id = GH_TypeLib.id_gh_int) Then
          AddVariable(name, CType(val, GH_Integer).Value)
        ElseIf (id = GH_TypeLib.id_gh_number) Then
          AddVariable(name, CType(val, GH_Number).Value)
        ElseIf (id = GH_TypeLib.id_gh_string) Then
          AddVariable(name, CType(val, GH_String).Value)
        ElseIf (id = GH_TypeLib.id_gh_point) Then
          AddVariable(name, CType(val, GH_Point).Value)
        ElseIf (id = GH_TypeLib.id_gh_vector) Then
          AddVariable(name, CType(val, GH_Vector).Value)
        ElseIf (id = GH_TypeLib.id_gh_plane) Then
          AddVariable(name, CType(val, GH_Plane).Value)
        ElseIf (id = GH_TypeLib.id_gh_complexnumber) Then
          AddVariable(name, CType(val, GH_ComplexNumber).Value)
        Else
          Throw New System.InvalidOperationException("value is not a type that can be cast to GH_Variant")
        End If
      End If
    End Sub

    ''' <summary>
    ''' Returns the live dictionary itself, so changes made through it are seen by later
    ''' evaluations.
    ''' </summary>
    Public ReadOnly Property Variables() As SortedDictionary(Of String, GH_Variant)
      Get
        Return m_variables
      End Get
    End Property
    ''' <summary>
    ''' Exposes the shared function table, keyed by upper-case name.
    ''' </summary>
    Friend ReadOnly Property Functions() As SortedList(Of String, IGH_ParserFunction)
      Get
        Return m_functions
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Read by Evaluate(Queue) on every call, so changing it affects the next evaluation.
    ''' </summary>
    Public Property ThrowExceptions() As Boolean
      Get
        Return m_throwexceptions
      End Get
      Set(ByVal value As Boolean)
        m_throwexceptions = value
      End Set
    End Property

#Region "Operators and functions"
    ''' <summary>
    ''' Matches a single character against the operator table. With the default level, the first
    ''' operator in sorted order that has this symbol is returned; with a level, only an operator of
    ''' that precedence matches.
    ''' </summary>
    Private Function IsOperator(ByVal token As Char, Optional ByVal level As GH_ParserPrecedence = GH_ParserPrecedence.Invalid, Optional ByRef [operator] As GH_ParserOperator = Nothing) As Boolean
      For Each op As GH_ParserOperator In m_operators
        If (op.m_symbol = token) Then
          If (level = GH_ParserPrecedence.Invalid OrElse op.m_precedence = level) Then
            [operator] = op
            Return True
          End If
        End If
      Next
      Return False
    End Function
    ''' <summary>
    ''' Unary operators are recognized by symbol (and, for "+" and "-", by Level4 precedence) and
    ''' need only opLeft. Everything else falls through to the binary table, which requires opRight.
    ''' </summary>
    Private Function Eval_Operator(ByVal op As GH_ParserOperator, ByVal opLeft As GH_Variant, Optional ByVal opRight As GH_Variant = Nothing) As GH_Variant
      If (opLeft Is Nothing OrElse opLeft.Type = GH_VariantType.null) Then Throw New GH_SyntaxException(String.Format("Left hand value of operator {0} is Null", op.m_symbol))

      Select Case op.m_symbol
        Case "+"c
          ' A binary "+" or "-" also enters these cases, but its Level1 precedence fails the test
          ' and drops out of the Select to the binary dispatch below.
          If (op.m_precedence = GH_ParserPrecedence.Level4) Then
            Return Op_UnaryPlus(opLeft)
          End If
        Case "-"c
          If (op.m_precedence = GH_ParserPrecedence.Level4) Then
            Return Op_UnaryMinus(opLeft)
          End If
        Case "!"c
          Return Op_UnaryBang(opLeft)
        Case "∆"c
          Return Op_UnaryImaginary(opLeft)
        Case "²"c
          Return Op_UnarySquare(opLeft)
        Case "³"c
          Return Op_UnaryCube(opLeft)
        Case "°"c
          Return Op_UnaryDeg2Rad(opLeft)
        Case "α"c
          Return Op_UnaryXComponent(opLeft)
        Case "β"c
          Return Op_UnaryYComponent(opLeft)
        Case "γ"c
          Return Op_UnaryZComponent(opLeft)
        Case "ο"c
          Return Op_UnaryOComponent(opLeft)
        Case "¬"c
          Return Op_UnaryNOT(opLeft)
      End Select

      ' Unary operators never reach this point, so a missing right operand here means a binary
      ' operator was given no value.
      If (opRight Is Nothing OrElse opRight.Type = GH_VariantType.null) Then Throw New GH_SyntaxException(String.Format("Right hand value of operator {0} is Null", op.m_symbol))

      Select Case op.m_symbol
        Case "^"c : Return Op_BinaryCircumflex(opLeft, opRight)
        Case "+"c : Return Op_BinaryAddition(opLeft, opRight)
        Case "-"c : Return Op_BinarySubtraction(opLeft, opRight)
        Case "*"c, "•"c : Return Op_BinaryMultiplication(opLeft, opRight)
        Case "/"c : Return Op_BinaryDivision(opLeft, opRight)
        Case "\"c : Return Op_BinaryIntegerDivision(opLeft, opRight)
        Case "%"c : Return Op_BinaryModulus(opLeft, opRight)
        Case "×"c, "┴"c : Return Op_BinaryCrossProduct(opLeft, opRight)
        Case "&"c : Return Op_BinaryAmpersand(opLeft, opRight)
        Case "↓"c : Return Op_BinaryPull(opLeft, opRight)
        Case "↑"c : Return Op_BinaryPush(opLeft, opRight)
        Case "↔"c : Return Op_BinaryDistance(opLeft, opRight)
        Case "Θ"c : Return Op_BinaryAngle(opLeft, opRight)
        Case "Λ"c : Return Op_BinaryAND(opLeft, opRight)
        Case "|"c : Return Op_BinaryOR(opLeft, opRight)
        Case "¿"c : Return Op_BinaryXOR(opLeft, opRight)
        Case "="c : Return Op_BinaryEquality(opLeft, opRight)
        ' Not-equal reuses the equality result and flips its stored boolean, so it follows the
        ' same type rules as "=".
        Case "≠"c
          Dim var As GH_Variant = Op_BinaryEquality(opLeft, opRight)
          var._data = Not var._Bool
          Return var
        Case "<"c : Return Op_BinarySmallerThan(opLeft, opRight)
        Case ">"c : Return Op_BinaryLargerThan(opLeft, opRight)
        Case "≤"c : Return Op_BinarySmallerThanOrEqual(opLeft, opRight)
        Case "≥"c : Return Op_BinaryLargerThanOrEqual(opLeft, opRight)
        Case "≈"c : Return Op_BinaryNearEquality(opLeft, opRight)
        Case Else : Throw New GH_SyntaxException(String.Format("Unknown operator: {0} encountered", op.m_symbol))
      End Select
    End Function

    ''' <summary>
    ''' Decides at tokenizing time whether a name becomes a Keyword. A variable named like a
    ''' function cannot be referenced, because it is parsed as a call.
    ''' </summary>
    Private Function IsFunction(ByVal Token As String) As Boolean
      Return m_functions.Keys.Contains(Token.ToUpperInvariant)
    End Function
    ''' <summary>
    ''' The name is only ever a token that IsFunction accepted, so the upper-cased key is present in
    ''' the shared table. The function receives the evaluated argument list.
    ''' </summary>
    Private Function Calc_Func(ByVal func As String, ByVal args As List(Of GH_Variant)) As GH_Variant
      If args Is Nothing Then args = New List(Of GH_Variant)

      Dim f As IGH_ParserFunction = m_functions(func.ToUpperInvariant)
      If f Is Nothing Then Throw New GH_SyntaxException(String.Format("Function {0} not defined", func))

      Return f.Run(args)
    End Function
#End Region

#Region "Recursive descent parser"
    ''' <summary>
    ''' Entry point of the descent; Level1 through Level6 are ordered from loosest to tightest
    ''' binding.
    ''' </summary>
    Private Function Level0(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' x
      Return Level1(tokens)
    End Function

    ''' <summary>
    ''' Each LevelN evaluates one operand at the next tighter level, then hands it to LevelN_Prime,
    ''' which absorbs any chain of operators of its own precedence.
    ''' </summary>
    Private Function Level1(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' x
      Return Level1_Prime(tokens, Level2(tokens))
    End Function

    Private Function Level2(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' x
      Return Level2_Prime(tokens, Level3(tokens))
    End Function

    Private Function Level3(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' x
      Return Level3_Prime(tokens, Level4(tokens))
    End Function

    ''' <summary>
    ''' Unlike the other levels there is no left operand here; Level4_Prime checks for a prefix
    ''' operator first.
    ''' </summary>
    Private Function Level4(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' -
      ' +
      ' x
      Return Level4_Prime(tokens)
    End Function

    ''' <summary>
    ''' Takes the queue ByVal, but Queue is a reference type, so dequeues made here still consume
    ''' the caller's tokens.
    ''' </summary>
    Private Function Level5(ByVal tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' !
      ' ²
      ' ³
      ' ° 
      ' x.o
      ' x.x
      ' x.y
      ' x.z
      ' x
      Return Level5_Prime(tokens, Level6(tokens))
    End Function

    ''' <summary>
    ''' Primary values: each branch dequeues exactly the tokens it consumes, leaving the rest for
    ''' the Prime methods above.
    ''' </summary>
    Private Function Level6(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      ' Possible tokens on this level:
      ' Identifier
      ' Function
      ' Const
      ' Number
      ' String
      ' {

      Dim p As GH_ParserSymbol = Nothing
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Throw New GH_SyntaxException("Invalid expression. (1351)")
      End If

      ' The Literal check keeps a quoted string "(" from being treated as an opening bracket. The
      ' block is parsed from Level0, and the next token must then be ")".
      If (p.m_class <> GH_ParserTokenClass.Literal AndAlso p.m_token = "(") Then
        ' enclosed expression      
        tokens.Dequeue()
        Dim lInvokedResult As GH_Variant = Level0(tokens)
        p = tokens.Dequeue()
        If (p.m_token <> ")") Then Throw New GH_SyntaxException("Invalid expression. (1364)")
        Return lInvokedResult
      Else
        Select Case p.m_class

          ' variable or const
          Case GH_ParserTokenClass.Identifier
            ' Identifiers are user variables or named constants; Resolve_Variable throws if the
            ' name is neither.
            tokens.Dequeue()
            Return Resolve_Variable(p.m_token)

          ' function
          Case GH_ParserTokenClass.Keyword
            ' arguments requires "(" immediately after the function name and collects
            ' comma-separated values.
            tokens.Dequeue()
            Return Calc_Func(p.m_token, arguments(tokens))

          ' number
          Case GH_ParserTokenClass.Numeric
            tokens.Dequeue()
            Dim lOut As Double
            Dim lnOut As Integer
            ' All-digit tokens become Integer variants, for example "42". An all-digit token too
            ' large for Int32, such as "3000000000", fails Integer.TryParse and falls through to
            ' the Double branch.
            If p.m_token.All(Function(c As Char) c >= "0"c AndAlso c <= "9"c) AndAlso Integer.TryParse(p.m_token, System.Globalization.NumberStyles.Integer, CultureInfo.InvariantCulture, lnOut) Then
              Return New GH_Variant(lnOut)
            ElseIf Double.TryParse(p.m_token, System.Globalization.NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowExponent Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, lOut) Then
              Return New GH_Variant(lOut)
            Else
              ' A token that is neither an integer nor a double yields an empty variant.
              ' Eval_Operator rejects this if it is later used as a left or right operand of a
              ' null type.
              Return New GH_Variant
            End If

          ' string
          Case GH_ParserTokenClass.Literal
            tokens.Dequeue()
            Return New GH_Variant(p.m_token)

          Case Else
            Throw New GH_SyntaxException(String.Format("Invalid expression: Unexpected symbol encountered ({0})", p.m_token))
        End Select
      End If
    End Function

    ''' <summary>
    ''' Applies Level1 operators left to right. For "8-3-2", Level2 gives 8, then 8-3 gives 5, and
    ''' the recursive call subtracts 2 to give 3.
    ''' </summary>
    Private Function Level1_Prime(ByRef tokens As Queue(Of GH_ParserSymbol), ByVal result As GH_Variant) As GH_Variant
      ' Possible tokens on this level:
      ' -
      ' +
      ' co
      Dim p As GH_ParserSymbol = Nothing
      Dim op As GH_ParserOperator = Nothing
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Return result
      End If

      ' Punctuation such as "," and operators of other levels, including ")", fail this test, so
      ' the current result is returned to the caller.
      If (p.m_class = GH_ParserTokenClass.Operator AndAlso IsOperator(p.m_token(0), GH_ParserPrecedence.Level1, op)) Then
        tokens.Dequeue()

        result = Eval_Operator(op, result, Level2(tokens))
        result = Level1_Prime(tokens, result)
      End If
      Return result
    End Function
    ''' <summary>
    ''' Same left-to-right folding for Level2 operators. For "12/3*2", 12/3 gives 4, then 4*2 gives
    ''' 8.
    ''' </summary>
    Private Function Level2_Prime(ByRef tokens As Queue(Of GH_ParserSymbol), ByVal result As GH_Variant) As GH_Variant
      Dim p As GH_ParserSymbol = Nothing
      Dim op As GH_ParserOperator = Nothing
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Return result
      End If

      If (p.m_class = GH_ParserTokenClass.Operator AndAlso IsOperator(p.m_token(0), GH_ParserPrecedence.Level2, op)) Then
        tokens.Dequeue()

        result = Eval_Operator(op, result, Level3(tokens))
        result = Level2_Prime(tokens, result)
      End If

      Return result
    End Function
    ''' <summary>
    ''' Level3 operators also fold left to right here. For "2^3^2" this computes (2^3)^2, giving 64.
    ''' </summary>
    Private Function Level3_Prime(ByRef tokens As Queue(Of GH_ParserSymbol), ByVal result As GH_Variant) As GH_Variant
      Dim p As GH_ParserSymbol = Nothing
      Dim op As GH_ParserOperator = Nothing
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Return result
      End If

      If (p.m_class = GH_ParserTokenClass.Operator AndAlso IsOperator(p.m_token(0), GH_ParserPrecedence.Level3, op)) Then
        tokens.Dequeue()

        result = Eval_Operator(op, result, Level4(tokens))
        result = Level3_Prime(tokens, result)
      End If

      Return result
    End Function
    ''' <summary>
    ''' An empty queue here means an operator or opening bracket was followed by nothing, hence the
    ''' premature-end error.
    ''' </summary>
    Private Function Level4_Prime(ByRef tokens As Queue(Of GH_ParserSymbol)) As GH_Variant
      Dim p As GH_ParserSymbol = Nothing
      Dim op As GH_ParserOperator = Nothing
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Throw New GH_SyntaxException(String.Format("Invalid expression: Premature end of expression"))
      End If

      ' The prefix operator is applied to a Level5 value, so "-2^2" negates 2 first and then
      ' squares it, giving 4. A second prefix operator right after the first reaches Level6 and
      ' raises the unexpected-symbol error.
      If (p.m_class = GH_ParserTokenClass.Operator AndAlso IsOperator(p.m_token(0), GH_ParserPrecedence.Level4, op)) Then
        tokens.Dequeue()

        ' No right operand is passed; Eval_Operator recognizes Negative, Positive and Not by
        ' symbol and precedence.
        Return Eval_Operator(op, Level5(tokens))
      Else
        Return Level5(tokens)
      End If
    End Function
    ''' <summary>
    ''' Applies postfix operators one after another to the value Level6 produced, recursing until
    ''' the next token is not a Level5 operator.
    ''' </summary>
    Private Function Level5_Prime(ByVal tokens As Queue(Of GH_ParserSymbol), ByVal result As GH_Variant) As GH_Variant
      Dim p As GH_ParserSymbol = Nothing
      Dim op As GH_ParserOperator = Nothing
      ' peek for token
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Return result
      End If

      ' ")" is registered as a Level5 operator, so it must be stopped here; it is left for Level6
      ' or arguments to consume as a closing bracket.
      If (p.m_token(0) = ")"c) Then
        Return result
      ElseIf (p.m_class = GH_ParserTokenClass.Operator AndAlso IsOperator(p.m_token(0), GH_ParserPrecedence.Level5, op)) Then
        tokens.Dequeue()

        Dim lInvokeResult As GH_Variant = Eval_Operator(op, result)
        Return Level5_Prime(tokens, lInvokeResult)
      Else
        Return result
      End If
    End Function

    ''' <summary>
    ''' At least one argument is always parsed, so an empty pair such as "f()" reaches Level6 with
    ''' ")" and raises the unexpected-symbol error.
    ''' </summary>
    Private Function arguments(ByVal tokens As Queue(Of GH_ParserSymbol)) As List(Of GH_Variant)
      Dim p As GH_ParserSymbol = Nothing
      Dim args As New List(Of GH_Variant)()
      If (tokens.Count > 0) Then
        p = tokens.Peek()
      Else
        Throw New GH_SyntaxException("Invalid expression. ( expected")
      End If

      If (p.m_token = "(") Then
        ' dequeue the '('
        tokens.Dequeue()
        ' Each argument is a full expression; parsing stops at "," or ")" because neither is
        ' consumed by any Prime level.
        args.Add(Level0(tokens))

        ' The token after each argument must be "," (another argument follows) or ")" (end of
        ' list); anything else throws. Running out of tokens fails in Queue.Dequeue.
        p = tokens.Dequeue()
        Do Until p.m_token = ")"
          If (p.m_token = ",") Then
            args.Add(Level0(tokens))
          Else
            Throw New GH_SyntaxException("Invalid expression. (1519)")
          End If

          p = tokens.Dequeue()
        Loop
        Return args
      Else
        Throw New GH_SyntaxException("Invalid expression. Expected ( instead of " & p.m_token)
      End If
    End Function
#End Region

#Region "Unary operators"
    Protected Function Op_UnaryPlus(ByVal V As GH_Variant) As GH_Variant
      Return V
    End Function
    ''' <summary>
    ''' Negation also covers booleans (logical Not) and planes, which are flipped with Rhino's
    ''' Plane.Flip. Point coordinates are negated individually.
    ''' </summary>
    Protected Function Op_UnaryMinus(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.bool
          Return New GH_Variant(Not V._Bool)
        Case GH_VariantType.double
          Return New GH_Variant(-V._Double)
        Case GH_VariantType.int
          Return New GH_Variant(-V._Int)
        Case GH_VariantType.complex
          Return New GH_Variant(-V._Complex)
        Case GH_VariantType.point
          Return New GH_Variant(New Rhino.Geometry.Point3d(-V._Point.X, -V._Point.Y, -V._Point.Z))
        Case GH_VariantType.plane
          Dim p As Rhino.Geometry.Plane = V._Plane
          p.Flip()
          Return New GH_Variant(p)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator - not defined for {0}", V.Type))
      End Select
    End Function
    ''' <summary>
    ''' Doubles are rounded by Convert.ToInt64, which rounds halves to even, so 2.5! is computed as
    ''' 2!.
    ''' </summary>
    Protected Function Op_UnaryBang(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Dim nValue As Int64 = 0
      Select Case V.Type
        Case GH_VariantType.int
          nValue = V._Int
        Case GH_VariantType.double
          nValue = Convert.ToInt64(V._Double)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator ! not defined for {0}", V.Type))
      End Select

      ' Negative values throw; 0! is 1.
      If (nValue < 0) Then Throw New GH_SolverException("Operator ! only defined for non-negative numbers")

      ' 0! and 1! skip the loop and stay 1. The product is accumulated in Double so large inputs
      ' do not overflow an integer.
      Dim result As Double = 1.0
      If (nValue > 1) Then
        For jj As Int64 = nValue To 1 Step -1
          result *= jj
        Next
      End If

      ' Results up to Int32.MaxValue come back as Integer, for example 5! gives 120. 13! is
      ' 6227020800, which exceeds that limit and is returned as a Double.
      If (result > Int32.MaxValue) OrElse Double.IsNaN(result) Then
        Return New GH_Variant(result)
      Else
        Return New GH_Variant(Convert.ToInt32(result))
      End If
    End Function
    ''' <summary>
    ''' Turns a real number into a purely imaginary complex value; 3 becomes 0+3i.
    ''' </summary>
    Protected Function Op_UnaryImaginary(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      If (V.IsNumeric) Then
        Return New GH_Variant(New Complex(0.0, V._Double))
      Else
        Throw New GH_SolverException("Operator i only defined for numeric values")
      End If
    End Function
    ''' <summary>
    ''' Points are squared coordinate by coordinate, so (2,3,4) becomes (4,9,16).
    ''' </summary>
    Protected Function Op_UnarySquare(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.double
          Return New GH_Variant(V._Double * V._Double)
        Case GH_VariantType.int
          Return New GH_Variant(V._Int * V._Int)
        Case GH_VariantType.complex
          Return New GH_Variant(V._Complex.Square())
        Case GH_VariantType.point
          Dim p As Rhino.Geometry.Point3d = V._Point
          Return New GH_Variant(New Rhino.Geometry.Point3d(System.Math.Pow(p.X, 2.0), System.Math.Pow(p.Y, 2.0), System.Math.Pow(p.Z, 2.0)))
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator ² not defined for {0}", V.Type))
      End Select
    End Function
    ''' <summary>
    ''' Complex cubes are computed as the square times the value. Points are cubed coordinate by
    ''' coordinate.
    ''' </summary>
    Protected Function Op_UnaryCube(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.double
          Return New GH_Variant(V._Double * V._Double * V._Double)
        Case GH_VariantType.int
          Return New GH_Variant(V._Int * V._Int * V._Int)
        Case GH_VariantType.complex
          Return New GH_Variant(V._Complex.Square() * V._Complex)
        Case GH_VariantType.point
          Dim p As Rhino.Geometry.Point3d = V._Point
          Return New GH_Variant(New Rhino.Geometry.Point3d(System.Math.Pow(p.X, 3.0), System.Math.Pow(p.Y, 3.0), System.Math.Pow(p.Z, 3.0)))
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator ³ not defined for {0}", V.Type))
      End Select
    End Function
    ''' <summary>
    ''' Converts degrees to radians; 180° gives pi.
    ''' </summary>
    Protected Function Op_UnaryDeg2Rad(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      If (V.IsNumeric) Then
        Dim D As Double = V._Double
        Return New GH_Variant(Math.PI * D / 180.0)
      Else
        Throw New GH_SyntaxException(String.Format("Operator ° not defined for {0}", V.Type))
      End If
    End Function
    ''' <summary>
    ''' Only planes have an origin component; it is returned as a new Point3d.
    ''' </summary>
    Protected Function Op_UnaryOComponent(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.plane
          Dim p As Rhino.Geometry.Plane = V._Plane
          Return New GH_Variant(New Rhino.Geometry.Point3d(p.Origin.X, p.Origin.Y, p.Origin.Z))
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator [.o] not defined for {0}", V.Type))
      End Select
    End Function

    ''' <summary>
    ''' The result type depends on the input: a point gives its X coordinate as a number, a plane
    ''' gives its X axis vector, and a complex number gives its real part.
    ''' </summary>
    Protected Function Op_UnaryXComponent(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.point
          Return New GH_Variant(V._Point.X)
        Case GH_VariantType.plane
          Return New GH_Variant(V._Plane.XAxis)
        Case GH_VariantType.complex
          Return New GH_Variant(V._Complex.Real)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator [.x] not defined for {0}", V.Type))
      End Select
    End Function
    Protected Function Op_UnaryYComponent(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.point
          Return New GH_Variant(V._Point.Y)
        Case GH_VariantType.plane
          Return New GH_Variant(V._Plane.YAxis)
        Case GH_VariantType.complex
          Return New GH_Variant(V._Complex.Imaginary)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator [.y] not defined for {0}", V.Type))
      End Select
    End Function
    ''' <summary>
    ''' Complex values have no Z component, so they fall into the error branch.
    ''' </summary>
    Protected Function Op_UnaryZComponent(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.point
          Return New GH_Variant(V._Point.Z)
        Case GH_VariantType.plane
          Return New GH_Variant(V._Plane.ZAxis)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator [.z] not defined for {0}", V.Type))
      End Select
    End Function
    ''' <summary>
    ''' Only booleans can be inverted; integers are not accepted here.
    ''' </summary>
    Protected Function Op_UnaryNOT(ByVal V As GH_Variant) As GH_Variant
      V.Evaluate()
      Select Case V.Type
        Case GH_VariantType.bool
          Return New GH_Variant(Not V._Bool)
        Case Else
          Throw New GH_SyntaxException(String.Format("Operator Not not defined for {0}", V.Type))
      End Select
    End Function
#End Region

#Region "Binary operators"
    ''' <summary>
    ''' The numeric case is tested first, so a power of two plain numbers always uses Math.Pow, even
    ''' when the result is NaN (for example (-8)^(1/3)).
    ''' </summary>
    Protected Function Op_BinaryCircumflex(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.IsNumeric AndAlso B.IsNumeric) Then
        Return New GH_Variant(Math.Pow(A._Double, B._Double))
      ElseIf (A.Type = GH_VariantType.complex OrElse B.Type = GH_VariantType.complex) Then
        Dim cA As New Complex(0, 0)
        Dim cB As New Complex(0, 0)

        If (A.Type = GH_VariantType.complex) Then
          cA.Real = A._Complex.Real
          cA.Imaginary = A._Complex.Imaginary
        Else
          cA.Real = A._Double
        End If
        If (B.Type = GH_VariantType.complex) Then
          cB.Real = B._Complex.Real
          cB.Imaginary = B._Complex.Imaginary
        Else
          cB.Real = B._Double
        End If

        Return New GH_Variant(cA.Power(cB))
      ElseIf (A.Type = GH_VariantType.point AndAlso B.IsNumeric) Then
        Dim p As Rhino.Geometry.Point3d = A._Point
        Dim d As Double = B._Double
        Return New GH_Variant(New Rhino.Geometry.Point3d(Math.Pow(p.X, d), Math.Pow(p.Y, d), Math.Pow(p.Z, d)))
      Else
        Throw New GH_SyntaxException(String.Format("Operator ^ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function

    ''' <summary>
    ''' Integer additions are checked for overflow, while every other numeric mix produces a Double.
    ''' </summary>
    Protected Function Op_BinaryAddition(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      ' The sum is computed in Int64 and stays Integer only if it fits; 2147483647+1 gives the
      ' Double 2147483648.
      If (A.Type = GH_VariantType.int AndAlso B.Type = GH_VariantType.int) Then
        Dim lResult As Int64 = Convert.ToInt64(A._Int) + B._Int
        If (lResult > Int32.MaxValue) Then
          Return New GH_Variant(Convert.ToDouble(lResult))
        ElseIf (lResult < Int32.MinValue) Then
          Return New GH_Variant(Convert.ToDouble(lResult))
        Else
          Return New GH_Variant(Convert.ToInt32(lResult))
        End If
      ElseIf (A.IsNumeric AndAlso B.IsNumeric) Then
        Return New GH_Variant(A._Double + B._Double)
      ElseIf (A.Type = GH_VariantType.complex AndAlso B.Type = GH_VariantType.complex) Then
        Return New GH_Variant(A._Complex + B._Complex)
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        Return New GH_Variant(A._Point + B._Point)
      ElseIf (A.Type = GH_VariantType.plane AndAlso B.Type = GH_VariantType.point) Then
        Dim p As Rhino.Geometry.Plane = A._Plane
        p.Origin = B._Point
        Return New GH_Variant(p)
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.plane) Then
        Dim p As Rhino.Geometry.Plane = B._Plane
        p.Origin = A._Point
        Return New GH_Variant(p)
      Else
        Throw New GH_SyntaxException(String.Format("Operator + not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Unlike addition there is no Integer branch, so 5-3 yields the Double 2.
    ''' </summary>
    Protected Function Op_BinarySubtraction(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.IsNumeric AndAlso B.IsNumeric) Then
        Return New GH_Variant(A._Double - B._Double)
      ElseIf (A.Type = GH_VariantType.complex AndAlso B.Type = GH_VariantType.complex) Then
        Return New GH_Variant(A._Complex - B._Complex)
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        Return New GH_Variant(A._Point - B._Point)
      ElseIf (A.Type = GH_VariantType.plane AndAlso B.Type = GH_VariantType.point) Then
        Dim p As Rhino.Geometry.Plane = A._Plane
        p.OriginX -= B._Point.X
        p.OriginY -= B._Point.Y
        p.OriginZ -= B._Point.Z
        Return New GH_Variant(p)
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.plane) Then
        Dim p As Rhino.Geometry.Plane = B._Plane
        p.OriginX -= A._Point.X
        p.OriginY -= A._Point.Y
        p.OriginZ -= A._Point.Z
        Return New GH_Variant(p)
      Else
        Throw New GH_SyntaxException(String.Format("Operator - not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' The "•" symbol shares this method with "*". Two points give their dot product, so
    ''' (1,2,3)*(4,5,6) gives 32.
    ''' </summary>
    Protected Function Op_BinaryMultiplication(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.IsNumeric AndAlso B.IsNumeric) Then
        Return New GH_Variant(A._Double * B._Double)
      ElseIf (A.Type = GH_VariantType.complex AndAlso B.Type = GH_VariantType.complex) Then
        Return New GH_Variant(A._Complex * B._Complex)
      ElseIf (A.IsNumeric AndAlso B.Type = GH_VariantType.point) Then
        Dim d As Double = A._Double
        Dim p As Rhino.Geometry.Point3d = B._Point
        Return New GH_Variant(New Rhino.Geometry.Point3d(d * p.X, d * p.Y, d * p.Z))
      ElseIf (A.Type = GH_VariantType.point AndAlso B.IsNumeric) Then
        Dim p As Rhino.Geometry.Point3d = A._Point
        Dim d As Double = B._Double
        Return New GH_Variant(New Rhino.Geometry.Point3d(p.X * d, p.Y * d, p.Z * d))
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        Dim pA As Rhino.Geometry.Point3d = A._Point
        Dim pB As Rhino.Geometry.Point3d = B._Point
        Return New GH_Variant(pA.X * pB.X + pA.Y * pB.Y + pA.Z * pB.Z)
      Else
        Throw New GH_SyntaxException(String.Format("Operator * not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Treats both points as vectors; (1,0,0)┴(0,1,0) gives (0,0,1).
    ''' </summary>
    Protected Function Op_BinaryCrossProduct(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        Dim pA As Rhino.Geometry.Point3d = A._Point
        Dim pB As Rhino.Geometry.Point3d = B._Point
        Return New GH_Variant(New Rhino.Geometry.Point3d(pA.Y * pB.Z - pB.Y * pA.Z, pA.Z * pB.X - pB.Z * pA.X, pA.X * pB.Y - pB.X * pA.Y))
      Else
        Throw New GH_SyntaxException(String.Format("Operator × (vector crossproduct) not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Numeric quotients are Doubles after a zero-divisor check; 7/2 gives 3.5.
    ''' </summary>
    Protected Function Op_BinaryDivision(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()
      If (A.IsNumeric AndAlso B.IsNumeric) Then
        If (B._Double = 0) Then Throw New GH_SolverException("Division by zero")

        Return New GH_Variant(A._Double / B._Double)
      ElseIf (A.Type = GH_VariantType.complex AndAlso B.Type = GH_VariantType.complex) Then
        Return New GH_Variant(A._Complex / B._Complex)
      ElseIf (A.IsNumeric AndAlso B.Type = GH_VariantType.point) Then
        Dim d As Double = A._Double
        Dim p As Rhino.Geometry.Point3d = B._Point
        ' Dividing a number by a point divides it by each coordinate, so any zero coordinate is
        ' rejected.
        If (p.X = 0 Or p.Y = 0 Or p.Z = 0) Then Throw New GH_SolverException("Division by zero")

        Return New GH_Variant(New Rhino.Geometry.Point3d(d / p.X, d / p.Y, d / p.Z))
      ElseIf (A.Type = GH_VariantType.point AndAlso B.IsNumeric) Then
        Dim p As Rhino.Geometry.Point3d = A._Point
        Dim d As Double = B._Double
        If (d = 0) Then Throw New GH_SolverException("Division by zero")

        Return New GH_Variant(New Rhino.Geometry.Point3d(p.X / d, p.Y / d, p.Z / d))
      Else
        Throw New GH_SyntaxException(String.Format("Operator / not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Both operands are read through their integer form and divided in Int64 with truncation
    ''' toward zero. The result is returned as a Double, so 7\2 gives 3.0 and -7\2 gives -3.0.
    ''' </summary>
    Protected Function Op_BinaryIntegerDivision(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.IsNumeric AndAlso B.IsNumeric) Then
        Dim nA As Int64 = Convert.ToInt64(A._Int)
        Dim nB As Int64 = Convert.ToInt64(B._Int)
        If (nB = 0) Then Throw New GH_SolverException("Division by zero")

        Return New GH_Variant(CDbl(nA \ nB))
      Else
        Throw New GH_SyntaxException(String.Format("Operator \ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' VB Mod on doubles keeps the sign of the dividend: 7.5%2 gives 1.5, and -7%3 gives -1.
    ''' </summary>
    Protected Function Op_BinaryModulus(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.IsNumeric AndAlso B.IsNumeric) Then
        Return New GH_Variant(A._Double Mod B._Double)
      Else
        Throw New GH_SyntaxException(String.Format("Operator Mod (%) not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function

    ''' <summary>
    ''' Joins the string forms of both operands, so 1&amp;2 gives "12". No Evaluate call is made
    ''' here.
    ''' </summary>
    Protected Function Op_BinaryAmpersand(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      Return New GH_Variant(String.Format("{0}{1}", A._String, B._String))
    End Function
    Protected Function Op_BinaryPull(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.plane) Then
        Dim p As Rhino.Geometry.Point3d = A._Point
        ' The point is remapped into plane coordinates with Plane.RemapToPlaneSpace.
        B._Plane.RemapToPlaneSpace(A._Point, p)
        Return New GH_Variant(p)
      Else
        Throw New GH_SyntaxException(String.Format("Operator ↓ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Interprets the point's coordinates as plane coordinates and returns Origin + X*XAxis +
    ''' Y*YAxis + Z*ZAxis in world space.
    ''' </summary>
    Protected Function Op_BinaryPush(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.plane) Then
        Dim p As Rhino.Geometry.Point3d = A._Point
        p = B._Plane.PointAt(p.X, p.Y, p.Z)
        Return New GH_Variant(p)
      Else
        Throw New GH_SyntaxException(String.Format("Operator ↑ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function

    ''' <summary>
    ''' Numbers give their absolute difference, for example 3↔7 gives 4. Mixing a point with a plane
    ''' measures to the plane's origin.
    ''' </summary>
    Protected Function Op_BinaryDistance(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      Dim pa As Rhino.Geometry.Point3d
      Dim pb As Rhino.Geometry.Point3d

      If (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        pa = A._Point
        Return New GH_Variant(pa.DistanceTo(B._Point))
      ElseIf (A.IsNumeric AndAlso B.IsNumeric) Then
        Dim da As Double = A._Double
        Dim db As Double = B._Double
        Return New GH_Variant(Math.Abs(da - db))
      ElseIf (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.plane) Then
        pa = A._Point
        Return New GH_Variant(pa.DistanceTo(B._Plane.Origin))
      ElseIf (A.Type = GH_VariantType.plane AndAlso B.Type = GH_VariantType.point) Then
        pb = B._Point
        Return New GH_Variant(pb.DistanceTo(A._Plane.Origin))
      Else
        Throw New GH_SyntaxException(String.Format("Operator ↔ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    ''' <summary>
    ''' Treats both points as vectors and returns the angle between them in radians; zero vectors
    ''' are rejected before unitizing.
    ''' </summary>
    Protected Function Op_BinaryAngle(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.point AndAlso B.Type = GH_VariantType.point) Then
        Dim pA As Rhino.Geometry.Point3d = A._Point
        Dim pB As Rhino.Geometry.Point3d = B._Point
        Dim vecA As New Rhino.Geometry.Vector3d(pA.X, pA.Y, pA.Z)
        Dim vecB As New Rhino.Geometry.Vector3d(pB.X, pB.Y, pB.Z)
        If vecA.IsZero Then Throw New GH_SolverException("Operator Θ not defined for zero-length vectors")
        If vecB.IsZero Then Throw New GH_SolverException("Operator Θ not defined for zero-length vectors")
        vecA.Unitize()
        vecB.Unitize()

        ' For unit vectors the chord length |a-b| equals 2·sin(θ/2), so θ = 2·asin(|a-b|/2). For
        ' (1,0,0) and (0,1,0) the chord is √2, half of it is 0.7071, and the result is π/2.
        Dim dot As Double = ((vecA.X - vecB.X) ^ 2 + (vecA.Y - vecB.Y) ^ 2 + (vecA.Z - vecB.Z) ^ 2)
        dot = Math.Sqrt(dot)
        dot *= 0.5
        ' The upper clamp keeps Math.Asin within its domain if rounding makes the half chord
        ' slightly exceed 1 for opposite vectors.
        dot = Math.Max(dot, -1)
        dot = Math.Min(dot, 1)

        Return New GH_Variant(2.0 * Math.Asin(dot))
      Else
        Throw New GH_SyntaxException(String.Format("Operator Θ not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function

    ''' <summary>
    ''' Booleans combine logically and integers bitwise; 6Λ3 gives 2. The same pattern gives 7 for
    ''' "|" and 5 for "¿" on these inputs.
    ''' </summary>
    Protected Function Op_BinaryAND(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.bool AndAlso B.Type = GH_VariantType.bool) Then
        Return New GH_Variant(A._Bool And B._Bool)
      ElseIf (A.Type = GH_VariantType.int AndAlso B.Type = GH_VariantType.int) Then
        Return New GH_Variant(A._Int And B._Int)
      Else
        Throw New GH_SyntaxException(String.Format("Operator And not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    Protected Function Op_BinaryOR(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.bool AndAlso B.Type = GH_VariantType.bool) Then
        Return New GH_Variant(A._Bool Or B._Bool)
      ElseIf (A.Type = GH_VariantType.int AndAlso B.Type = GH_VariantType.int) Then
        Return New GH_Variant(A._Int Or B._Int)
      Else
        Throw New GH_SyntaxException(String.Format("Operator Or not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function
    Protected Function Op_BinaryXOR(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      A.Evaluate()
      B.Evaluate()

      If (A.Type = GH_VariantType.bool AndAlso B.Type = GH_VariantType.bool) Then
        Return New GH_Variant(A._Bool Xor B._Bool)
      ElseIf (A.Type = GH_VariantType.int AndAlso B.Type = GH_VariantType.int) Then
        Return New GH_Variant(A._Int Xor B._Int)
      Else
        Throw New GH_SyntaxException(String.Format("Operator Xor not defined for {0} and {1}", A.Type, B.Type))
      End If
    End Function

    ''' <summary>
    ''' Same-type values are compared exactly. Two nulls are equal, and plane equality requires an
    ''' identical origin and all three axes.
    ''' </summary>
    Protected Function Op_BinaryEquality(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.null
            Return New GH_Variant(True)
          Case GH_VariantType.bool
            Return New GH_Variant(A._Bool = B._Bool)

          Case GH_VariantType.double
            Return New GH_Variant(A._Double = B._Double)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int = B._Int)

          Case GH_VariantType.string
            Return New GH_Variant(A._String = B._String)

          Case GH_VariantType.point
            Dim pA As Rhino.Geometry.Point3d = A._Point
            Dim pB As Rhino.Geometry.Point3d = B._Point
            Return New GH_Variant((pA.X = pB.X) AndAlso (pA.Y = pB.Y) AndAlso (pA.Z = pB.Z))
          Case GH_VariantType.plane
            Dim pA As Rhino.Geometry.Plane = A._Plane
            Dim pB As Rhino.Geometry.Plane = B._Plane
            If (pA.Origin <> pB.Origin) Then Return New GH_Variant(False)
            If (pA.XAxis <> pB.XAxis) Then Return New GH_Variant(False)
            If (pA.YAxis <> pB.YAxis) Then Return New GH_Variant(False)
            If (pA.ZAxis <> pB.ZAxis) Then Return New GH_Variant(False)
            Return New GH_Variant(True)
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(A._Double = B._Double)
      End If

      ' Any other type mismatch, and same-type kinds without a case above (such as complex),
      ' compare as not equal.
      Return New GH_Variant(False)
    End Function
    ''' <summary>
    ''' Numbers and point coordinates count as equal within 1e-10, strings compare
    ''' case-insensitively, and planes need close origins plus parallel axes within 1e-5 radians.
    ''' </summary>
    Protected Function Op_BinaryNearEquality(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      Dim tolerance As Double = 0.0000000001
      Dim tolerance_ang As Double = 0.00001
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.double
            Return New GH_Variant(Math.Abs(A._Double - B._Double) < tolerance)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int = B._Int)

          Case GH_VariantType.string
            Return New GH_Variant(A._String.Equals(B._String, StringComparison.OrdinalIgnoreCase))

          Case GH_VariantType.point
            Dim pA As Rhino.Geometry.Point3d = A._Point
            Dim pB As Rhino.Geometry.Point3d = B._Point
            Dim dx As Double = Math.Abs(pA.X - pB.X)
            Dim dy As Double = Math.Abs(pA.Y - pB.Y)
            Dim dz As Double = Math.Abs(pA.Z - pB.Z)
            Return New GH_Variant((dx < tolerance) AndAlso (dy < tolerance) AndAlso (dz < tolerance))

          Case GH_VariantType.plane
            Dim pA As Rhino.Geometry.Plane = A._Plane
            Dim pB As Rhino.Geometry.Plane = B._Plane
            If (pA.Origin.DistanceTo(pB.Origin) > tolerance) Then Return New GH_Variant(False)
            ' IsParallelTo returns 1 only for parallel vectors in the same direction, so an
            ' antiparallel axis makes the planes unequal.
            If (pA.XAxis.IsParallelTo(pB.XAxis, tolerance_ang) <> 1) Then Return New GH_Variant(False)
            If (pA.YAxis.IsParallelTo(pB.YAxis, tolerance_ang) <> 1) Then Return New GH_Variant(False)
            If (pA.ZAxis.IsParallelTo(pB.ZAxis, tolerance_ang) <> 1) Then Return New GH_Variant(False)
            Return New GH_Variant(True)
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(Math.Abs(A._Double - B._Double) < tolerance)
      End If

      ' Types without a tolerance rule here, such as booleans or nulls, use exact equality.
      Return Op_BinaryEquality(A, B)
    End Function

    ''' <summary>
    ''' Ordering comparisons accept booleans, numbers and strings; other same-type values and
    ''' mismatched non-numeric types throw.
    ''' </summary>
    Protected Function Op_BinarySmallerThan(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.null
            Return New GH_Variant(False)
          Case GH_VariantType.bool
            ' VB stores True as -1, so True < False would hold natively. Reversing the operator
            ' makes False sort before True, and the other three comparisons do the same.
            Return New GH_Variant((A._Bool > B._Bool))

          Case GH_VariantType.double
            Return New GH_Variant(A._Double < B._Double)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int < B._Int)

          Case GH_VariantType.string
            ' VB string relational operators follow the project's Option Compare setting.
            Return New GH_Variant((A._String < B._String))
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(A._Double < B._Double)
      End If

      Throw New GH_SyntaxException(String.Format("Operator < not defined for {0} and {1}", A.Type, B.Type))
    End Function
    Protected Function Op_BinaryLargerThan(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.null
            Return New GH_Variant(False)
          Case GH_VariantType.bool
            Return New GH_Variant((A._Bool < B._Bool))

          Case GH_VariantType.double
            Return New GH_Variant(A._Double > B._Double)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int > B._Int)

          Case GH_VariantType.string
            Return New GH_Variant((A._String > B._String))
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(A._Double > B._Double)
      End If

      Throw New GH_SyntaxException(String.Format("Operator > not defined for {0} and {1}", A.Type, B.Type))
    End Function
    Protected Function Op_BinarySmallerThanOrEqual(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.null
            Return New GH_Variant(False)
          Case GH_VariantType.bool
            Return New GH_Variant((A._Bool >= B._Bool))

          Case GH_VariantType.double
            Return New GH_Variant(A._Double <= B._Double)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int <= B._Int)

          Case GH_VariantType.string
            Return New GH_Variant((A._String <= B._String))
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(A._Double <= B._Double)
      End If

      Throw New GH_SyntaxException(String.Format("Operator ≤ not defined for {0} and {1}", A.Type, B.Type))
    End Function
    Protected Function Op_BinaryLargerThanOrEqual(ByVal A As GH_Variant, ByVal B As GH_Variant) As GH_Variant
      If (A.Type = B.Type) Then
        Select Case A.Type
          Case GH_VariantType.null
            Return New GH_Variant(False)
          Case GH_VariantType.bool
            Return New GH_Variant((A._Bool <= B._Bool))

          Case GH_VariantType.double
            Return New GH_Variant(A._Double >= B._Double)
          Case GH_VariantType.int
            Return New GH_Variant(A._Int >= B._Int)

          Case GH_VariantType.string
            Return New GH_Variant((A._String >= B._String))
        End Select
      ElseIf ((A.Type = GH_VariantType.double Or A.Type = GH_VariantType.int) AndAlso (B.Type = GH_VariantType.double Or B.Type = GH_VariantType.int)) Then
        Return New GH_Variant(A._Double >= B._Double)
      End If

      Throw New GH_SyntaxException(String.Format("Operator ≥ not defined for {0} and {1}", A.Type, B.Type))
    End Function
#End Region

#Region "IO"
    ''' <summary>
    ''' Tokenizes the expression into m_symbols, replacing any earlier cache. On failure the cache
    ''' is cleared before the exception is raised.
    ''' </summary>
    Public Function CacheSymbols(ByVal Expression As String) As Boolean
      If Not (SolveSymbols(Expression, m_symbols)) Then
        m_symbols = Nothing
        Throw New GH_SyntaxException("Expression syntax could not be parsed, unknown error")
      End If

      Return True
    End Function
    ''' <summary>
    ''' Returns a copy so the caller can dequeue from it without consuming the cached tokens; an
    ''' empty or missing cache gives Nothing.
    ''' </summary>
    Public Function CachedSymbols() As Queue(Of GH_ParserSymbol)
      If (m_symbols Is Nothing) Then Return Nothing
      If (m_symbols.Count = 0) Then Return Nothing
      Return New Queue(Of GH_ParserSymbol)(m_symbols)
    End Function

    ''' <summary>
    ''' Evaluates the symbols cached by the last CacheSymbols call.
    ''' </summary>
    Public Function Evaluate() As GH_Variant
      Return Evaluate(m_symbols)
    End Function
    ''' <summary>
    ''' The flag is checked on every call. With exceptions off, any failure, including a missing
    ''' queue, yields an empty variant.
    ''' </summary>
    Public Function Evaluate(ByVal qHint As Queue(Of GH_ParserSymbol)) As GH_Variant
      If (m_throwexceptions) Then
        Return Evaluate_Internal(qHint)
      Else
        Try
          Return Evaluate_Internal(qHint)
        Catch ex As Exception
          Return New GH_Variant()
        End Try
      End If
    End Function
    ''' <summary>
    ''' Works on a copy of the queue, so the same tokens can be evaluated repeatedly, for example
    ''' after variables change.
    ''' </summary>
    Private Function Evaluate_Internal(ByVal qHint As Queue(Of GH_ParserSymbol)) As GH_Variant
      Dim symbols As New Queue(Of GH_ParserSymbol)(qHint)

      Dim result As GH_Variant = Level0(symbols)
      ' Tokens left after a complete expression mean the input was not fully parsed. For "2 3",
      ' Level0 returns 2 and the error lists {3}.
      If (symbols.Count > 0) Then
        Dim strTokens As String = "{"
        For i As Integer = 1 To symbols.Count
          strTokens &= String.Format("{0}, ", symbols.Dequeue.m_token)
        Next
        strTokens = strTokens.TrimEnd(", ".ToCharArray())
        strTokens &= "}"
        Throw New GH_SyntaxException("A number of tokens could not be evaluated: " & strTokens)
      End If

      Return result
    End Function

    ''' <summary>
    ''' Tokenizing happens outside the guarded Evaluate(Queue) call, so syntax errors raised while
    ''' caching are thrown even when ThrowExceptions is False.
    ''' </summary>
    Public Function Evaluate(ByVal expression As String) As GH_Variant
      expression = expression.Trim()

      CacheSymbols(expression)
      Return Evaluate()
    End Function

    ''' <summary>
    ''' Checks bracket nesting with a stack of open positions; a null or empty string is balanced
    ''' and leaves error_at at -1.
    ''' </summary>
    Public Shared Function BalancedCharTest(str As String, char_open As Char, char_close As Char, <Out> ByRef error_at As Integer) As Boolean
      error_at = -1
      If String.IsNullOrEmpty(str) Then Return True

      Dim stack As New Stack(Of Integer)
      For i As Integer = 0 To str.Length - 1
        Dim c As Char = str(i)

        If (c = char_open) Then
          stack.Push(i)
        ElseIf (c = char_close) Then
          If stack.Count = 0 Then
            ' An unmatched closing character reports its own index; for "a)" that is 1.
            error_at = i
            Return False
          Else
            stack.Pop()
          End If
        End If
      Next

      If stack.Count > 0 Then
        ' For unclosed openings, the position reported is the innermost unmatched opening index
        ' plus two; for "(a(b)" the opening at 0 is left, so error_at is 2.
        error_at = stack.Peek() + 2
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Orders variable names by their upper-invariant forms, so entries differing only in case
    ''' share one key.
    ''' </summary>
    Private Class OrdinalIgnoreCaseComparer
      Implements IComparer(Of String)

      Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
        If (x Is Nothing) Then
          If (y Is Nothing) Then Return 0
          Return -1
        End If

        If (y Is Nothing) Then Return +1
        ' Nothing sorts before any string. Non-null names are compared with String.CompareTo on
        ' the upper-cased forms.
        Return x.ToUpperInvariant.CompareTo(y.ToUpperInvariant)
      End Function
    End Class

#Region "Solver"
    ''' <summary>
    ''' Tells SolveSymbols what to do after each character solver: Continue tries the next solver,
    ''' ContinueDo restarts the loop at the current (possibly advanced) index, and JumpToTokenizer
    ''' goes straight to the state-machine step.
    ''' </summary>
    Private Enum GH_SolverContinuation
      [Continue]
      ContinueDo
      JumpToTokenizer
      Abort
    End Enum
    ''' <summary>
    ''' Mutable cursor shared by all solver methods: m_start marks the current token's first
    ''' character, m_index is the read position, and the flags track an open string or number.
    ''' m_lexstate and m_column are the 1-based state and character class used to index m_state.
    ''' </summary>
    Private Class GH_SymbolRange
      Public m_start As Integer = 0
      Public m_index As Integer = 0
      Public b_literal As Boolean = False
      Public b_numeric As Boolean = False
      Public b_isbaseradix As Boolean = False
      Public b_ispowerradix As Boolean = False
      Public b_isscientific As Boolean = False
      Public m_lexstate As Integer = 1
      Public m_column As Integer = 1
    End Class
    ''' <summary>
    ''' Scans the expression one character at a time. Each character is offered to the string and
    ''' number solvers in a fixed order before the state machine classifies it, and finished tokens
    ''' are enqueued into Symbols as they complete.
    ''' </summary>
    Private Function SolveSymbols(ByVal Expression As String, ByRef Symbols As Queue(Of GH_ParserSymbol)) As Boolean
      Symbols = New Queue(Of GH_ParserSymbol)()
      ' The appended space gives the last token a terminating character. Without it, a trailing
      ' name or number would never be emitted, and the look-ahead after a closing quote could read
      ' past the end.
      Expression &= " "
      Dim Q As New GH_SymbolRange()

      While (Q.m_index < Expression.Length)  '  iterate over all symbols
        Dim C As Char = Expression(Q.m_index)

#Region "Solver blocks"
        ' Open strings and numbers are handled before new ones start, so characters inside a
        ' literal or number never reach the state machine.
        Select Case SolveStringContinuation(Expression, Q, Symbols)
          Case GH_SolverContinuation.Continue : Exit Select
          Case GH_SolverContinuation.ContinueDo : Continue While
          Case GH_SolverContinuation.JumpToTokenizer : GoTo TOKENIZE
        End Select
        Select Case SolveNumberContinuation(Expression, Q, Symbols)
          Case GH_SolverContinuation.Continue : Exit Select
          Case GH_SolverContinuation.ContinueDo : Continue While
          Case GH_SolverContinuation.JumpToTokenizer : GoTo TOKENIZE
        End Select

        Select Case SolveStringBeginnings(Expression, Q, Symbols)
          Case GH_SolverContinuation.Continue : Exit Select
          Case GH_SolverContinuation.ContinueDo : Continue While
          Case GH_SolverContinuation.JumpToTokenizer : GoTo TOKENIZE
        End Select
        Select Case SolveNumberBeginnings(Expression, Q, Symbols)
          Case GH_SolverContinuation.Continue : Exit Select
          Case GH_SolverContinuation.ContinueDo : Continue While
          Case GH_SolverContinuation.JumpToTokenizer : GoTo TOKENIZE
        End Select
        ' An IndexOf result of -1 maps to column 2, and a character at lookup index 0 (tab) maps
        ' to column 3.
        Q.m_column = m_operator_lut.IndexOf(C) + 3

        'lookup & consume
        Select Case Q.m_column
          ' Characters outside the lookup string become column 1 if they can form a name or
          ' constant; anything else, such as ",", becomes column 6, which produces punctuation.
          Case 2
            If (IsValidNameChar(C) OrElse IsValidConstChar(C)) Then
              Q.m_column = 1
            Else
              Q.m_column = 6
            End If
          ' "(" at column 6, ")" and every appended operator symbol all collapse into column 7,
          ' the operator class.
          Case Is > 5
            Q.m_column = 7
        End Select
#End Region

TOKENIZE:
        ' Advances the state machine with the current character's class; states 1 and 2 emit
        ' nothing, and the states below emit one token each.
        Q.m_lexstate = m_state(Q.m_lexstate - 1, Q.m_column - 1)
        Select Case Q.m_lexstate
          Case 3 ' Lexeme
            Dim lexeme As New GH_ParserSymbol()
            ' The name runs up to, but not including, the character that ended it; names that
            ' match a registered function become Keywords.
            lexeme.m_token = Expression.Substring(Q.m_start, Q.m_index - Q.m_start)
            If (Me.IsFunction(lexeme.m_token)) Then
              lexeme.m_class = GH_ParserTokenClass.Keyword
            Else
              lexeme.m_class = GH_ParserTokenClass.Identifier
            End If
            Symbols.Enqueue(lexeme)

            Q.m_lexstate = 1
            ' Steps back so the terminating character is read again from state 1 and can begin the
            ' next token.
            Q.m_index -= 1
          Case 5 'Number
            Dim number As New GH_ParserSymbol()
            number.m_token = Expression.Substring(Q.m_start, Q.m_index - Q.m_start)
            number.m_class = GH_ParserTokenClass.Numeric
            Symbols.Enqueue(number)

            Q.m_lexstate = 1
            Q.m_index -= 1
          Case 6 ' Punctuation
            Dim punct As New GH_ParserSymbol()
            ' Punctuation includes the current character, so the index is not stepped back.
            punct.m_token = Expression.Substring(Q.m_start, Q.m_index - Q.m_start + 1)
            punct.m_class = GH_ParserTokenClass.Punctuation
            Symbols.Enqueue(punct)

            Q.m_lexstate = 1
          Case 7 ' Operator
            Dim op As New GH_ParserSymbol()
            ' Operators are always one character long, taken at the token start.
            op.m_token = Expression.Substring(Q.m_start, 1)
            op.m_class = GH_ParserTokenClass.Operator
            Symbols.Enqueue(op)

            Q.m_lexstate = 1
        End Select

        ' Whenever the machine is back in state 1, the next token starts at the new index, which
        ' also skips whitespace.
        Q.m_index += 1
        If (Q.m_lexstate = 1) Then Q.m_start = Q.m_index
      End While

      Return True
    End Function
    ''' <summary>
    ''' Inside a string literal, every character is consumed until a quote that is not doubled.
    ''' </summary>
    Private Function SolveStringContinuation(ByRef Expression As String, ByVal Range As GH_SymbolRange, ByVal Symbols As Queue(Of GH_ParserSymbol)) As GH_SolverContinuation
      If (Not Range.b_literal) Then Return GH_SolverContinuation.Continue

      If (Expression(Range.m_index) = """"c) Then
        ' A doubled quote is an escaped quote and does not end the literal; the trailing space
        ' appended in SolveSymbols guarantees a character exists after the final quote.
        If (Expression(Range.m_index + 1) = """"c) Then
          Range.m_index += 2
          Return GH_SolverContinuation.ContinueDo
        Else
          Dim str As New GH_ParserSymbol()
          ' The token excludes the surrounding quotes and un-escapes doubled quotes; the source
          ' "say ""hi""" becomes say "hi".
          str.m_token = Expression.Substring(Range.m_start + 1, (Range.m_index - Range.m_start) - 1)
          str.m_token = str.m_token.Replace("""""", """")
          str.m_class = GH_ParserTokenClass.Literal
          Symbols.Enqueue(str)

          Range.b_literal = False
          Range.m_index += 1 'skip to last quotemark
          Range.m_start = Range.m_index

          Return GH_SolverContinuation.ContinueDo
        End If
      Else
        Range.m_index += 1
        Return GH_SolverContinuation.ContinueDo
      End If
    End Function
    ''' <summary>
    ''' Extends an open number while characters stay numeric. The number is closed at the first
    ''' other character, which is then reprocessed from the start of the loop.
    ''' </summary>
    Private Function SolveNumberContinuation(ByRef Expression As String, ByVal Range As GH_SymbolRange, ByVal Symbols As Queue(Of GH_ParserSymbol)) As GH_SolverContinuation
      If (Not Range.b_numeric) Then Return GH_SolverContinuation.Continue

      Dim C As Char = Expression(Range.m_index)
      If (Not Me.IsNumeric(C)) Then
        Dim num As New GH_ParserSymbol()
        num.m_token = Expression.Substring(Range.m_start, Range.m_index - Range.m_start)
        num.m_class = GH_ParserTokenClass.Numeric
        Symbols.Enqueue(num)

        Range.b_numeric = False
        Range.b_isbaseradix = False
        Range.b_ispowerradix = False
        Range.b_isscientific = False
        Range.m_start = Range.m_index

        Return GH_SolverContinuation.ContinueDo
      ElseIf (Me.IsDigit(C)) Then
        Range.m_index += 1
        Return GH_SolverContinuation.ContinueDo
      ElseIf (C = "."c) Then

        If (Not Range.b_isbaseradix) Then
          Range.b_isbaseradix = True
          Range.m_index += 1
          Return GH_SolverContinuation.ContinueDo
        ElseIf (Range.b_isscientific) Then
          Range.b_ispowerradix = True
          Range.m_index += 1
          Return GH_SolverContinuation.ContinueDo
        Else
          Throw New GH_SyntaxException("Invalid numeric syntax encountered: " & Expression.Substring(Range.m_start, Range.m_index - Range.m_start))
        End If
      ElseIf (C = "e"c OrElse C = "E"c) Then
        If (Not Range.b_isscientific) Then
          Range.b_isscientific = True
          Range.m_index += 1
          Return GH_SolverContinuation.ContinueDo
        Else
          Throw New GH_SyntaxException("Invalid numeric syntax encountered: " & Expression.Substring(Range.m_start, Range.m_index - Range.m_start))
        End If
      Else
        ' The remaining characters are "+" and "-". They continue the number only directly after
        ' an exponent letter, so "1e-3" stays one token while "2-3" splits into 2, "-" and 3.
        Dim P As Char = Expression(Range.m_index - 1)
        If (P = "e"c OrElse P = "E"c) Then
          Range.m_index += 1
          Return GH_SolverContinuation.ContinueDo
        Else
          Dim num As New GH_ParserSymbol()
          num.m_token = Expression.Substring(Range.m_start, Range.m_index - Range.m_start)
          num.m_class = GH_ParserTokenClass.Numeric
          Symbols.Enqueue(num)

          Range.b_numeric = False
          Range.b_isbaseradix = False
          Range.b_ispowerradix = False
          Range.b_isscientific = False
          Range.m_start = Range.m_index

          Return GH_SolverContinuation.ContinueDo
        End If
      End If
    End Function

    ''' <summary>
    ''' A double quote outside any open token starts a literal at this position; the quote itself is
    ''' skipped.
    ''' </summary>
    Private Function SolveStringBeginnings(ByRef Expression As String, ByVal Range As GH_SymbolRange, ByVal Symbols As Queue(Of GH_ParserSymbol)) As GH_SolverContinuation
      If (Range.b_literal) Then Return GH_SolverContinuation.Continue
      If (Range.b_numeric) Then Return GH_SolverContinuation.Continue

      If (Expression(Range.m_index) = """"c) Then
        Range.m_start = Range.m_index
        Range.m_index += 1
        Range.b_literal = True

        Return GH_SolverContinuation.ContinueDo
      End If

      Return GH_SolverContinuation.Continue
    End Function
    ''' <summary>
    ''' Numbers start with a digit or "." unless the previous character belongs to a name, so "x2"
    ''' stays one identifier. A leading "-" is never part of a number and is tokenized as an
    ''' operator.
    ''' </summary>
    Private Function SolveNumberBeginnings(ByRef Expression As String, ByVal Range As GH_SymbolRange, ByVal Symbols As Queue(Of GH_ParserSymbol)) As GH_SolverContinuation
      If (Range.b_literal) Then Return GH_SolverContinuation.Continue
      If (Range.b_numeric) Then Return GH_SolverContinuation.Continue

      Dim C As Char = Expression(Range.m_index)

      If (C = "."c OrElse Me.IsDigit(C)) Then
        ' The index check keeps the look-back from reading before the first character.
        If (Range.m_index > 0) Then
          If Me.IsValidNameChar(Expression(Range.m_index - 1)) Then
            Return GH_SolverContinuation.Continue
          End If
        End If

        Range.m_start = Range.m_index
        Range.m_index += 1
        Range.b_numeric = True
        Range.b_isbaseradix = (C = "."c)
        Range.b_ispowerradix = False
        Range.b_isscientific = False

        Return GH_SolverContinuation.ContinueDo
      End If

      Return GH_SolverContinuation.Continue
    End Function
#End Region


    ''' <summary>
    ''' User variables are checked first, so a variable named "pi" overrides the built-in constant.
    ''' The token is upper-cased, but the dictionary's comparer already makes the lookup
    ''' case-insensitive.
    ''' </summary>
    Private Function Resolve_Variable(ByVal token As String) As GH_Variant
      Dim key As String = token.ToUpperInvariant()
      If (m_variables.ContainsKey(key)) Then
        Return m_variables(key)
      End If

      Select Case key
        Case "NULL" : Return New GH_Variant()

        Case "E" : Return New GH_Variant(Math.E)
        Case "PI", "Π" : Return New GH_Variant(Math.PI)
        ' The golden ratio, (1+√5)/2 ≈ 1.618. The Greek glyphs π and φ upper-case to Π and Φ,
        ' which is why the cases test those forms.
        Case "PHI", "Φ" : Return New GH_Variant(0.5 * (1 + Math.Sqrt(5)))
        Case "NAN" : Return New GH_Variant(Double.NaN)

        Case "INF", "INFINITY", "∞" : Return New GH_Variant(Double.PositiveInfinity)
        ' Double.Epsilon is the smallest positive Double (about 4.94e-324), not a rounding
        ' tolerance.
        Case "EPS", "EPSILON" : Return New GH_Variant(Double.Epsilon)

        Case "¼" : Return New GH_Variant(0.25)
        Case "½" : Return New GH_Variant(0.5)
        Case "¾" : Return New GH_Variant(0.75)
        Case "⅓" : Return New GH_Variant(1 / 3)
        Case "⅔" : Return New GH_Variant(2 / 3)

        Case "MINVALUE" : Return New GH_Variant(Double.MinValue)
        Case "MAXVALUE" : Return New GH_Variant(Double.MaxValue)

        Case "TRUE" : Return New GH_Variant(True)
        Case "FALSE" : Return New GH_Variant(False)

        ' Unit vectors are stored as points, matching how the vector operators above treat
        ' point-typed values.
        Case "UNITX" : Return New GH_Variant(New Rhino.Geometry.Point3d(1, 0, 0))
        Case "UNITY" : Return New GH_Variant(New Rhino.Geometry.Point3d(0, 1, 0))
        Case "UNITZ" : Return New GH_Variant(New Rhino.Geometry.Point3d(0, 0, 1))
        ' World planes are built from the origin and two axis vectors; the third axis follows from
        ' the Plane constructor.
        Case "WORLDXY" : Return New GH_Variant(New Rhino.Geometry.Plane(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Vector3d(1, 0, 0), New Rhino.Geometry.Vector3d(0, 1, 0)))
        Case "WORLDXZ" : Return New GH_Variant(New Rhino.Geometry.Plane(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Vector3d(1, 0, 0), New Rhino.Geometry.Vector3d(0, 0, 1)))
        Case "WORLDYZ" : Return New GH_Variant(New Rhino.Geometry.Plane(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Vector3d(0, 1, 0), New Rhino.Geometry.Vector3d(0, 0, 1)))
      End Select

      Throw New GH_SyntaxException("Unknown variable encountered: " & token)
    End Function

#End Region

  End Class
End Namespace
