Namespace Grasshopper.Kernel.Expressions
  Public NotInheritable Class GH_ExpressionSyntaxWriter
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the graphic pass before the evaluator pass on one GH_CodeString. The evaluator pass
    ''' turns the symbols ∑, ∏, Ā, Ū and Ġ, produced by the graphic pass, into function names. Null
    ''' or empty input gives String.Empty.
    ''' </summary>
    Public Shared Function RewriteAll(ByVal Expression As String) As String
      If Expression Is Nothing Then Return String.Empty
      If Expression.Length = 0 Then Return String.Empty

      Dim code As New GH_CodeString(Expression)
      RewriteForGraphicInterface(code)
      RewriteForEvaluator(code)
      Return code.Flatten
    End Function
    ''' <summary>
    ''' Null or empty input gives String.Empty without building a GH_CodeString.
    ''' </summary>
    Public Shared Function RewriteForGraphicInterface(ByVal expression As String) As String
      If expression Is Nothing Then Return String.Empty
      If expression.Length = 0 Then Return String.Empty

      Dim result As New GH_CodeString(expression)
      RewriteForGraphicInterface(result)

      Return result.Flatten
    End Function
    ''' <summary>
    ''' Turns typed shorthands into single display symbols. Each call works on the output of the
    ''' previous one, so reordering lines can change results where patterns overlap.
    ''' </summary>
    Public Shared Sub RewriteForGraphicInterface(ByVal code As GH_CodeString)
      code.Replace("**", "┴", True, True)

      code.Replace("<cross>", "┴", True, True)
      code.Replace("<crossproduct>", "┴", True, True)
      code.Replace("<outer>", "┴", True, True)

      ' Several spellings map to one symbol. A new alias needs one more Replace call with the same
      ' target.
      code.Replace("<d>", "°", True, True) 'degrees
      code.Replace("<deg>", "°", True, True) 'degrees
      code.Replace("<degrees>", "°", True, True) 'degrees

      code.Replace("<2>", "²", True, True) 'squared
      code.Replace("<square>", "²", True, True) 'squared

      code.Replace("<3>", "³", True, True) 'cubed
      code.Replace("<cube>", "³", True, True) 'cubed

      code.Replace("<project>", "↓", True, True)
      code.Replace("<pull>", "↓", True, True)

      code.Replace("<push>", "↑", True, True)

      code.Replace("<dist>", "↔", True, True)
      code.Replace("<distance>", "↔", True, True)

      ' Both inequality spellings become ≠. The evaluator pass later maps the word xor to this
      ' same symbol.
      code.Replace("!=", "≠", True, True)
      code.Replace("<>", "≠", True, True)

      code.Replace("<=", "≤", True, True)
      code.Replace("=<", "≤", True, True)
      code.Replace(">=", "≥", True, True)
      code.Replace("=>", "≥", True, True)

      code.Replace("<almost>", "≈", True, True)
      code.Replace("<almostequal>", "≈", True, True)
      code.Replace("<approx>", "≈", True, True)
      code.Replace("<approximately>", "≈", True, True)
      code.Replace("<similar>", "≈", True, True)
      ' Every tilde becomes ≈, not only ones written inside angle brackets.
      code.Replace("~", "≈", True, True)

      code.Replace("<sum>", "∑", True, True)
      code.Replace("<sumtotal>", "∑", True, True)
      code.Replace("<summate>", "∑", True, True)

      code.Replace("<prod>", "∏", True, True)
      code.Replace("<product>", "∏", True, True)

      code.Replace("<average>", "Ā", True, True)
      code.Replace("<mean>", "Ā", True, True)

      code.Replace("<hmean>", "Ū", True, True)
      code.Replace("<harmonic>", "Ū", True, True)
      code.Replace("<harmonicmean>", "Ū", True, True)

      code.Replace("<gmean>", "Ġ", True, True)
      code.Replace("<geometric>", "Ġ", True, True)
      code.Replace("<geometricmean>", "Ġ", True, True)


      code.Replace("<pi>", "π", True, True)
      code.Replace("<phi>", "φ", True, True)

      code.Replace("<inf>", "∞", True, True)
      code.Replace("<infinity>", "∞", True, True)

      code.Replace("<1/2>", "½", True, True)
      code.Replace("<0.5>", "½", True, True)
      code.Replace("<half>", "½", True, True)

      code.Replace("<1/4>", "¼", True, True)
      code.Replace("<0.25>", "¼", True, True)
      code.Replace("<quarter>", "¼", True, True)

      code.Replace("<3/4>", "¾", True, True)
      code.Replace("<0.75>", "¾", True, True)
      code.Replace("<threequarters>", "¾", True, True)

      code.Replace("<1/3>", "⅓", True, True)
      code.Replace("<third>", "⅓", True, True)

      code.Replace("<2/3>", "⅔", True, True)
      code.Replace("<twothirds>", "⅔", True, True)

    End Sub

    ''' <summary>
    ''' Null or empty input gives String.Empty. Symbols from the graphic pass must already be
    ''' present for the aggregate names to appear.
    ''' </summary>
    Public Shared Function RewriteForEvaluator(ByVal Expression As String) As String
      If Expression Is Nothing Then Return String.Empty
      If Expression.Length = 0 Then Return String.Empty

      Dim result As New GH_CodeString(Expression)
      RewriteForEvaluator(result)

      Return result.Flatten
    End Function
    ''' <summary>
    ''' Whole-word operators go through ReplaceToken. Member suffixes become Greek symbols, and
    ''' braces and brackets become function calls.
    ''' </summary>
    Public Shared Sub RewriteForEvaluator(ByVal sCode As GH_CodeString)

      sCode.ReplaceToken("mod", "%", True, True)

      sCode.ReplaceToken("or", "|", True, True)
      sCode.ReplaceToken("and", "Λ", True, True)
      ' xor and inequality end up as the same symbol.
      sCode.ReplaceToken("xor", "≠", True, True)
      sCode.ReplaceToken("not", "¬", True, True)

      ' Suffixes x, u, r and real all map to α. The y, v, i and imaginary group maps to β, and z
      ' and w map to γ.
      sCode.Replace(".x", "α", True, True) : sCode.Replace(".u", "α", True, True) : sCode.Replace(".real", "α", True, True) : sCode.Replace(".r", "α", True, True)
      sCode.Replace(".y", "β", True, True) : sCode.Replace(".v", "β", True, True) : sCode.Replace(".imaginary", "β", True, True) : sCode.Replace(".imag", "β", True, True) : sCode.Replace(".i", "β", True, True)
      sCode.Replace(".z", "γ", True, True) : sCode.Replace(".w", "γ", True, True) : sCode.Replace(".o", "ο", True, True)

      ' For example, "{a,b}" becomes " Define(a,b)". Every closing brace becomes a parenthesis,
      ' matched or not.
      sCode.Replace("{", " Define(", True, True) : sCode.Replace("}", ")", True, True)
      ' For example, "[v]" becomes " Unitize(v)".
      sCode.Replace("[", " Unitize(", True, True) : sCode.Replace("]", ")", True, True)

      ' For example, "∑(1,2)" becomes " Sum(1,2)".
      sCode.Replace("∑", " Sum", True, True)
      sCode.Replace("∏", " Prod", True, True)

      sCode.Replace("Ā", " Mean", True, True)
      sCode.Replace("Ū", " HMean", True, True)
      sCode.Replace("Ġ", " GMean", True, True)

    End Sub

      '± - Plus-Minus Sign			Alt+0177
      '× - Multiplication Sign	Alt+0215
      '÷ - Division Sign			Alt+0247
      '° - Degree Sign    		Alt+0176
      '¤ - Generic Currency Sign              U+00A4 ISOnum

      '¼ - Vulgar Fraction 1/4                U+00BC ISOnum
      '½ - Vulgar Fraction 1/2                U+00BD ISOnum
      '¾ - Vulgar Fraction 3/4                U+00BE ISOnum

      '½ - Vulgar Fraction One Half                U+00BD ISOnum
      '⅓ - Vulgar Fraction One Third               U+2153 ISOnum
      '¼ - Vulgar Fraction One Quarter             U+00BC ISOnum
      '⅕ - Vulgar Fraction One Fifth               U+2155 ISOnum
      '⅙ - Vulgar Fraction One Sixth               U+2159 ISOnum
      '⅐ - Vulgar Fraction One Seventh             U+2150 ISOnum
      '⅛ - Vulgar Fraction One Eighth              U+215B ISOnum
      '⅑ - Vulgar Fraction One Ninth               U+2151 ISOnum
      '⅒ - Vulgar Fraction One Tenth               U+2152 ISOnum
      '⅔ - Vulgar Fraction Two Thirds              U+2154 ISOnum
      '¾ - Vulgar Fraction Three Quarters          U+00BE ISOnum
      '⅖ - Vulgar Fraction Two Fifths              U+2156 ISOnum
      '⅗ - Vulgar Fraction Three Fifths            U+2157 ISOnum
      '⅘ - Vulgar Fraction Four Fifths             U+2158 ISOnum
      '⅚ - Vulgar Fraction Five Sixths             U+215A ISOnum
      '⅜ - Vulgar Fraction Three Eighths           U+215C ISOnum
      '⅝ - Vulgar Fraction Five Eighths            U+215D ISOnum
      '⅞ - Vulgar Fraction Seven Eighths           U+215E ISOnum
      '⅟ - Fraction Numerator One

      '© - U+00A9
  End Class
End Namespace
