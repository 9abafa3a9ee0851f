' Implements Atan2 by passing both arguments, each read through _Double, to Math.Atan2 in the
' order given.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionArcTangent2 : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Atan2", "Atan2(x, y)", "Returns the angle whose tangent is the quotient of two specified numbers", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_NumericParam(args(0))
      Test_NumericParam(args(1))

      ' Both values go to Math.Atan2 unchanged, so Atan2(1, 1) gives π/4 and Atan2(0, -1) gives π.
      Return New GH_Variant(Math.Atan2(args(0)._Double, args(1)._Double))
    End Function
  End Class
End Namespace
