' Implements Cos for double, int and complex arguments, with real inputs read as radians.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionCosine : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Cos", "Cos(x)", "Returns the cosine of an angle", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      Select Case args(0).Type
        Case GH_VariantType.double : Return New GH_Variant(Math.Cos(args(0)._Double))
        ' An int widens to Double here, so Cos(0) returns the double 1, not an int.
        Case GH_VariantType.int : Return New GH_Variant(Math.Cos(args(0)._Int))

        Case GH_VariantType.complex : Return New GH_Variant(args(0)._Complex.Cos())

        ' Any type other than these three returns Nothing.
        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
