' Implements Atan, which returns the arctangent in radians of a double, int or complex argument.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionArcTangent : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Atan", "Atan(x)", "Returns the angle whose tangent is the specified number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      Select Case args(0).Type
        Case GH_VariantType.double : Return New GH_Variant(Math.Atan(args(0)._Double))
        Case GH_VariantType.int : Return New GH_Variant(Math.Atan(args(0)._Int))

        ' Complex inputs use the Complex type's own ATan. Any other type that reaches the Select
        ' returns Nothing rather than raising an exception.
        Case GH_VariantType.complex : Return New GH_Variant(args(0)._Complex.ATan)
        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
