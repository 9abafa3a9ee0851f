' Implements Log10 for double and int arguments through Math.Log10. Any other type returns
' Nothing.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionBase10Logarithm : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Log10", "Log10(x)", "Returns the base 10 logarithm of a specified number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      ' For example, Log10(1000) gives 3, Log10(0) gives negative infinity and a negative input
      ' gives NaN.
      If args(0).Type = GH_VariantType.double Then
        Return New GH_Variant(Math.Log10(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        Return New GH_Variant(Math.Log10(args(0)._Int))
      Else
        Return Nothing
      End If

    End Function
  End Class
End Namespace
