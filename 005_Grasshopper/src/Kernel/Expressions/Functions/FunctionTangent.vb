' Implements Tan for double, int and complex arguments, with real inputs read as radians.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionTangent : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Tan", "Tan(x)", "Returns the tangent of an angle", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      Select Case args(0).Type
        Case GH_VariantType.double : Return New GH_Variant(Math.Tan(args(0)._Double))
        ' An int widens to Double here. Tan of a value near π/2 returns a very large finite
        ' number, because π/2 is not exact in a Double.
        Case GH_VariantType.int : Return New GH_Variant(Math.Tan(args(0)._Int))

        ' Complex inputs use the Complex type's own Tan. Any other type returns Nothing.
        Case GH_VariantType.complex : Return New GH_Variant(args(0)._Complex.Tan)

        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
