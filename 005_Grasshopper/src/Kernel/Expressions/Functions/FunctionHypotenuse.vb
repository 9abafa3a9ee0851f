' Implements Hypot, the square root of the sum of the squares of both arguments.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionHypotenuse : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Hypot", "Hypot(x, y)", "Returns the length of the hypotenuse of a right triangle", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      Test_NumericParam(args(0))
      Test_NumericParam(args(1))

      Dim legA As Double = args(0)._Double
      Dim legB As Double = args(1)._Double

      ' For example, Hypot(3, 4) gives 5. Squaring very large legs can overflow to infinity before
      ' the root is taken.
      Return New GH_Variant(Math.Sqrt(Math.Pow(legA, 2) + Math.Pow(legB, 2)))
    End Function
  End Class
End Namespace
