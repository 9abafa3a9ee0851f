' Implements Ceiling. It rounds doubles, and each part of a complex value, up to a whole number,
' and returns ints unchanged. Any other type raises a signature exception.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionCeiling : Inherits GH_ParserFunction

#Region " Constructors "
    Sub New()
      MyBase.New("Ceiling", "Ceiling(x)", "Returns the smallest integer greater than or equal to the specified number", Nothing)
    End Sub

#End Region

#Region " Methods "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' For example, Ceiling(2.1) is 3 and Ceiling(-2.1) is -2, returned as ints. Results
        ' outside the Int32 range stay double.
        Return WholeNumberVariant(Math.Ceiling(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' An int is already whole, so it is returned as it is.
        Return New GH_Variant(args(0)._Int)
      ElseIf args(0).Type = GH_VariantType.complex Then
        ' Each complex part is rounded up on its own, so (1.2, -1.8i) becomes (2, -1i). The result
        ' stays complex instead of going through WholeNumberVariant.
        Return New GH_Variant(New Complex(Math.Ceiling(args(0)._Complex.Real), Math.Ceiling(args(0)._Complex.Imaginary)))
      Else
        Throw New GH_SignatureException(args, Me.FriendlyName)
      End If
    End Function
#End Region

  End Class

End Namespace
