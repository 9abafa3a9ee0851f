Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionDeg : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Deg", "Deg(x)", "Converts an angle in radians to degrees", Nothing)
    End Sub
    ''' <summary>
    ''' The argument is read through _Double whatever its Type. The result is always a new double
    ''' variant computed as 180·x/π.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      ' For example, π gives 180 and π/2 gives 90.
      Return New GH_Variant(180.0 * args(0)._Double / Math.PI)
    End Function
  End Class
End Namespace
