Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionSquareRoot : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Sqrt", "Sqrt(x)", "Returns the square root of a specified number", Nothing)
    End Sub
    ''' <summary>
    ''' A negative double gives NaN from Math.Sqrt. Only complex input takes Complex.SquareRoot.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' Math.Sqrt gives the non-negative root of a non-negative double, so Sqrt(2.25) gives 1.5.
        Return New GH_Variant(Math.Sqrt(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' The integer widens to Double first, so Sqrt(9) gives the double 3.0 rather than an int
        ' variant, and Sqrt(-4) gives NaN rather than a complex root.
        Return New GH_Variant(Math.Sqrt(args(0)._Int))
      ElseIf args(0).Type = GH_VariantType.complex Then
        Return New GH_Variant(args(0)._Complex.SquareRoot)
      Else
        ' Types other than double, int and complex give Nothing rather than an exception.
        Return Nothing
      End If
    End Function
  End Class
End Namespace
