' Implements Log with an optional base. One argument gives the natural logarithm; two give the
' logarithm in base b.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionLogarithm : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Log", "Log(x[,b])", "Returns the base [b] logarithm of a specified number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1, 2)
      Test_NumericParam(args(0))

      Dim value As Double = args(0)._Double

      If args.Count = 1 Then
        Return New GH_Variant(Math.Log(value))
      ElseIf args.Count = 2 Then
        ' The base is read through _Double, so Log(8, 2) gives 3. Math.Log returns NaN for a base
        ' of 1 or a negative base.
        Dim logbase As Double = args(1)._Double
        Return New GH_Variant(Math.Log(value, logbase))
      Else
        Return Nothing
      End If

    End Function
  End Class
End Namespace
