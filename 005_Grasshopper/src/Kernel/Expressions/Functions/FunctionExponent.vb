Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionExponent : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Exp", "Exp(x)", "Returns e raised to the specified power", Nothing)
    End Sub
    ''' <summary>
    ''' For example, Exp(1) is about 2.718. Complex input uses Complex.Exponential, and other types
    ''' return Nothing.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' Math.Exp gives positive infinity for inputs above about 709.78 and tends to 0 for large
        ' negative inputs, so Exp(-1000) gives 0.
        Return New GH_Variant(Math.Exp(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' The integer widens to Double before Math.Exp, so Exp(2) gives a double variant near
        ' 7.389 rather than an int variant.
        Return New GH_Variant(Math.Exp(args(0)._Int))
      ElseIf args(0).Type = GH_VariantType.complex Then
        Return New GH_Variant(args(0)._Complex.Exponential)
      Else
        ' Types other than double, int and complex give Nothing rather than an exception.
        Return Nothing
      End If

    End Function
  End Class
End Namespace
