Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionCDbl : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("CDbl", "CDbl(x)", "Creates a floating point number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' A double keeps its value unchanged, so CDbl(2.5) gives 2.5 in a new double variant.
        Return New GH_Variant(CDbl(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' An integer widens to Double without loss, so 7 becomes 7.0 in a double variant.
        Return New GH_Variant(CDbl(args(0)._Int))
      ElseIf args(0).Type = GH_VariantType.complex Then
        ' Only the real part is kept and the imaginary part is discarded, so 3+4i gives 3.
        Return New GH_Variant(args(0)._Complex.Real)
      Else
        ' Any type other than double, int or complex raises a syntax error naming the function by
        ' its FriendlyName. Acos and Sqrt return Nothing for such types instead.
        Throw New GH_SyntaxException(String.Format("Function {0} can only be called with a parameter that evaluates to a number", Me.FriendlyName))
      End If
    End Function
  End Class
End Namespace
