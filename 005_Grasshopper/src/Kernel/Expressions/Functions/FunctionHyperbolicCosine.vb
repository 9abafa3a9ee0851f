' Implements Cosh through Math.Cosh for double and int arguments. Complex and all other types
' return Nothing.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionHyperbolicCosine : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Cosh", "Cosh(x)", "Returns the hyperbolic cosine of an angle", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      Select Case args(0).Type
        Case GH_VariantType.double : Return New GH_Variant(Math.Cosh(args(0)._Double))
        ' Cosh grows very fast: Cosh(1000) is past the Double range and gives positive infinity.
        Case GH_VariantType.int : Return New GH_Variant(Math.Cosh(args(0)._Int))

        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
