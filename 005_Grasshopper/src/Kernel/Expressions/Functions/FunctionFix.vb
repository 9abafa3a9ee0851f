' Implements Fix, which truncates toward zero. Doubles lose their fractional part, ints pass
' through unchanged and other types return Nothing.
Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionFix : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("Fix", "Fix(x)", "Returns the integer portion of a number", Nothing)
    End Sub
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      If args(0).Type = GH_VariantType.double Then
        ' Fix truncates toward zero, so Fix(-2.7) gives -2, whereas Floor gives -3.
        Return WholeNumberVariant(Fix(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        Return New GH_Variant(args(0)._Int)
      Else
        Return Nothing
      End If
    End Function
  End Class
End Namespace
