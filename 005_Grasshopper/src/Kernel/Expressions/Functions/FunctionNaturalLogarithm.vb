' Implements Ln, the natural logarithm of a double, int or complex argument. Other types return
' Nothing.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionNaturalLogarithm : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Ln", "Ln(x)", "Returns the natural (base e) logarithm of a specified number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' A negative double gives NaN, and Ln(0) gives negative infinity.
        Return New GH_Variant(Math.Log(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        Return New GH_Variant(Math.Log(args(0)._Int))
      ElseIf args(0).Type = GH_VariantType.complex Then
        ' Complex inputs use the Complex type's own Log, which also takes negative real parts.
        Return New GH_Variant(args(0)._Complex.Log)
      Else
        Return Nothing
      End If

    End Function
  End Class

End Namespace
