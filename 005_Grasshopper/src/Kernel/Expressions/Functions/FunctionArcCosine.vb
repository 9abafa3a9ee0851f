Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionArcCosine : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Acos", "Acos(x)", "Returns the angle whose cosine is the specified number", Nothing)
    End Sub
    ''' <summary>
    ''' Math.Acos returns NaN outside [-1, 1], and complex input goes to Complex.ACos. Other types
    ''' return Nothing.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      Select Case args(0).Type
        ' Math.Acos returns radians from 0 to π, so Acos(1) gives 0 and Acos(-1) gives π.
        Case GH_VariantType.double : Return New GH_Variant(Math.Acos(args(0)._Double))
        ' The integer is widened to Double before Math.Acos, so the result is a double variant.
        ' Only -1, 0 and 1 give a number; every other integer gives NaN.
        Case GH_VariantType.int : Return New GH_Variant(Math.Acos(args(0)._Int))

        Case GH_VariantType.complex : Return New GH_Variant(args(0)._Complex.ACos)

        Case Else : Return Nothing
      End Select
    End Function
  End Class
End Namespace
