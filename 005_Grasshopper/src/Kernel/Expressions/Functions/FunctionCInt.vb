Namespace Grasshopper.Kernel.Expressions.Functions
  Class FunctionCInt : Inherits GH_ParserFunction
    Public Sub New()
      MyBase.New("CInt", "CInt(x)", "Converts a number or string to the nearest integer", Nothing)
    End Sub
    ''' <summary>
    ''' The result depends on the variant's Type: a double is rounded, an int is copied, and nothing
    ''' else is converted.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0))

      If args(0).Type = GH_VariantType.double Then
        ' CInt rounds half to even, so 2.5 gives 2 and 3.5 gives 4. It throws OverflowException
        ' outside the Int32 range.
        Return New GH_Variant(CInt(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' An int variant comes back as a new variant holding the same value, with no rounding.
        Return New GH_Variant(args(0)._Int)
      Else
        ' Any type other than double or int lands here, complex included since there is no complex
        ' branch, and raises a syntax error naming the function.
        Throw New GH_SyntaxException(String.Format("Function {0} can only be called with a parameter that evaluates to a number", FriendlyName))
      End If
    End Function
  End Class
End Namespace
