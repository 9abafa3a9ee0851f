Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionInt : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Int", "Int(x)", "Returns the integer portion of a number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      ' Only double input is rounded down here. The int branch below needs no rounding.
      If args(0).Type = GH_VariantType.double Then
        ' Int rounds toward negative infinity, so Int(-2.5) is -3. Results outside Int32 stay
        ' double.
        Return WholeNumberVariant(Int(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' An int is already whole, so its value is copied into a new int variant unchanged.
        Return New GH_Variant(args(0)._Int)
      Else
        ' Any type other than double or int, complex included, ends evaluation with a syntax error
        ' that names the function.
        Throw New GH_SyntaxException(String.Format("Function {0} can only be called with a parameter that evaluates to a number", FriendlyName))
      End If
    End Function
  End Class
End Namespace
