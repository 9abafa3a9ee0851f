Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionRad : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Rad", "Rad(x)", "Converts an angle in degrees to radians", Nothing)
    End Sub
    ''' <summary>
    ''' The argument is read through _Double whatever its Type. The result is a new double variant
    ''' computed as π·x/180, so 45 gives about 0.785.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      ' For example, 180 gives π and 90 gives π/2.
      Return New GH_Variant(Math.PI * args(0)._Double / 180.0)
    End Function
  End Class
End Namespace
