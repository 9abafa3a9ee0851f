' Rewrites expression text in two stages. The display stage turns typed tags and ASCII operators
' into single Unicode symbols. The evaluator stage turns word operators, letter suffixes, braces
' and brackets, and some of those symbols into forms the evaluator reads. Each stage has a String
' overload that wraps the text in an EH_CodeString, rewrites it and flattens it. Each stage also
' has an overload that edits a given EH_CodeString, so the stages can be chained on one object.
' Null or empty input gives an empty string.
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Expressions
Public NotInheritable Class EH_ExpressionSyntaxWriter
  ''' <summary>
  ''' The private constructor blocks instances, since every member is Shared.
  ''' </summary>
  Private Sub New()
  End Sub
  ''' <summary>
  ''' The display stage has to run first, because the evaluator stage converts the symbols that
  ''' stage produces. For example, "&lt;mean&gt;(L)" becomes "Ā(L)" and then " Mean(L)".
  ''' </summary>
  Public Shared Function RewriteAll(ByVal Expression As String) As String
    If Expression Is Nothing Then Return String.Empty
    If Expression.Length = 0 Then Return String.Empty

    Dim Script As New EH_CodeString(Expression)
    EH_ExpressionSyntaxWriter.RewriteForGraphicInterface(Script)
    EH_ExpressionSyntaxWriter.RewriteForEvaluator(Script)
    Return Script.Flatten()
  End Function
  Public Shared Function RewriteForGraphicInterface(ByVal Expression As String) As String
    If Expression Is Nothing Then Return String.Empty
    If Expression.Length = 0 Then Return String.Empty

    Dim sCode As New EH_CodeString(Expression)
    RewriteForGraphicInterface(sCode)
    Return sCode.Flatten()
  End Function
  Public Shared Sub RewriteForGraphicInterface(ByVal sCode As EH_CodeString)
    ' Several synonyms map to each symbol: "**" and three tags all become the same character.
    sCode.Replace("**", "┴", True, True)
    sCode.Replace("<cross>", "┴", True, True)
    sCode.Replace("<crossproduct>", "┴", True, True)
    sCode.Replace("<outer>", "┴", True, True)

    sCode.Replace("<d>", "°", True, True)
    sCode.Replace("<deg>", "°", True, True)
    sCode.Replace("<degrees>", "°", True, True)
    sCode.Replace("<2>", "²", True, True)
    sCode.Replace("<square>", "²", True, True)
    sCode.Replace("<3>", "³", True, True)
    sCode.Replace("<cube>", "³", True, True)

    sCode.Replace("<project>", "↓", True, True)
    sCode.Replace("<pull>", "↓", True, True)
    sCode.Replace("<push>", "↑", True, True)
    sCode.Replace("<dist>", "↔", True, True)
    sCode.Replace("<distance>", "↔", True, True)

    ' Both spellings of each comparison collapse to one symbol: "!=" and "<>" become ≠, and "<="
    ' and "=<" become ≤.
    sCode.Replace("!=", "≠", True, True)
    sCode.Replace("<>", "≠", True, True)
    sCode.Replace("<=", "≤", True, True)
    sCode.Replace("=<", "≤", True, True)
    sCode.Replace(">=", "≥", True, True)
    sCode.Replace("=>", "≥", True, True)

    sCode.Replace("<almost>", "≈", True, True)
    sCode.Replace("<almostequal>", "≈", True, True)
    sCode.Replace("<approx>", "≈", True, True)
    sCode.Replace("<approximately>", "≈", True, True)
    sCode.Replace("<similar>", "≈", True, True)
    sCode.Replace("~", "≈", True, True)

    sCode.Replace("<sum>", "∑", True, True)
    sCode.Replace("<sumtotal>", "∑", True, True)
    sCode.Replace("<summate>", "∑", True, True)
    sCode.Replace("<prod>", "∏", True, True)
    sCode.Replace("<product>", "∏", True, True)

    sCode.Replace("<average>", "Ā", True, True)
    sCode.Replace("<mean>", "Ā", True, True)

    sCode.Replace("<hmean>", "Ū", True, True)
    sCode.Replace("<harmonic>", "Ū", True, True)
    sCode.Replace("<harmonicmean>", "Ū", True, True)

    sCode.Replace("<gmean>", "Ġ", True, True)
    sCode.Replace("<geometric>", "Ġ", True, True)
    sCode.Replace("<geometricmean>", "Ġ", True, True)

    sCode.Replace("<pi>", "π", True, True)
    sCode.Replace("<phi>", "φ", True, True)
    sCode.Replace("<inf>", "∞", True, True)
    sCode.Replace("<infinity>", "∞", True, True)

    ' A fraction can be written as a ratio, a decimal or a word tag, and all three give the same
    ' symbol.
    sCode.Replace("<1/2>", "½", True, True)
    sCode.Replace("<0.5>", "½", True, True)
    sCode.Replace("<half>", "½", True, True)
    sCode.Replace("<1/4>", "¼", True, True)
    sCode.Replace("<0.25>", "¼", True, True)
    sCode.Replace("<quarter>", "¼", True, True)
    sCode.Replace("<3/4>", "¾", True, True)
    sCode.Replace("<0.75>", "¾", True, True)
    sCode.Replace("<threequarters>", "¾", True, True)
    sCode.Replace("<1/3>", "⅓", True, True)
    sCode.Replace("<third>", "⅓", True, True)
    sCode.Replace("<2/3>", "⅔", True, True)
    sCode.Replace("<twothirds>", "⅔", True, True)
  End Sub

  Public Shared Function RewriteForEvaluator(ByVal Expression As String) As String
    If Expression Is Nothing Then Return String.Empty
    If Expression.Length = 0 Then Return String.Empty

    Dim sCode As New EH_CodeString(Expression)
    RewriteForEvaluator(sCode)
    Return sCode.Flatten()
  End Function
  Public Shared Sub RewriteForEvaluator(ByVal sCode As EH_CodeString)
    ' The word operators go through ReplaceToken, while every other step here uses Replace. "xor"
    ' maps to ≠, the same symbol the display stage produces for "!=" and "<>".
    sCode.ReplaceToken("mod", "%", True, True)
    sCode.ReplaceToken("or", "|", True, True)
    sCode.ReplaceToken("and", "Λ", True, True)
    sCode.ReplaceToken("xor", "≠", True, True)
    sCode.ReplaceToken("not", "¬", True, True)

    ' The suffixes pair up: .x or .u gives α, .y or .v gives β, and .z or .w gives γ.
    sCode.Replace(".x", "α", True, True)
    sCode.Replace(".u", "α", True, True)
    sCode.Replace(".y", "β", True, True)
    sCode.Replace(".v", "β", True, True)
    sCode.Replace(".z", "γ", True, True)
    sCode.Replace(".w", "γ", True, True)
    sCode.Replace(".o", "ο", True, True)
    ' Each brace or bracket is replaced on its own, so "{1,2,3}" becomes " Define(1,2,3)" and
    ' "[v]" becomes " Unitize(v)".
    sCode.Replace("{", " Define(", True, True)
    sCode.Replace("}", ")", True, True)
    sCode.Replace("[", " Unitize(", True, True)
    sCode.Replace("]", ")", True, True)
    ' Only these five display symbols are turned back into names; π, φ, ∞, the fractions, degree,
    ' power, arrow and comparison symbols stay as symbols.
    sCode.Replace("∑", " Sum", True, True)
    sCode.Replace("∏", " Prod", True, True)
    sCode.Replace("Ā", " Mean", True, True)
    sCode.Replace("Ū", " HMean", True, True)
    sCode.Replace("Ġ", " GMean", True, True)
  End Sub
End Class
End Namespace
