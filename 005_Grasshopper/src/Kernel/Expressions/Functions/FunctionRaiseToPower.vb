' Implements Pow for two numeric arguments or two complex arguments. Any other pairing raises a
' signature exception.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionRaiseToPower : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Pow", "Pow(x, y)", "Returns a specified number or vector raised to the specified power", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)
      If args(0).IsNumeric AndAlso args(1).IsNumeric Then
        ' Both values are read through _Double, so Pow(2, 10) returns the double 1024, and Pow(-8,
        ' 1/3) gives NaN from Math.Pow.
        Return New GH_Variant(Math.Pow(args(0)._Double, args(1)._Double))
      ElseIf (args(0).Type = GH_VariantType.complex) AndAlso (args(1).Type = GH_VariantType.complex) Then
        ' A pair that mixes a numeric and a complex value matches neither branch and reaches the
        ' exception.
        Return New GH_Variant(args(0)._Complex.Power(args(1)._Complex))
      Else
        Throw New GH_SignatureException(args, Me.FriendlyName)
      End If
    End Function
  End Class
End Namespace
