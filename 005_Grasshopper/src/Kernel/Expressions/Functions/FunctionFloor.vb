' Implements Floor. It rounds doubles, and each part of a complex value, down to a whole number,
' and returns ints unchanged. Any other type raises a signature exception.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionFloor : Inherits GH_ParserFunction

#Region " Constructors "
    Sub New()
      MyBase.New("Floor", "Floor(x)", "Returns the largest integer less than or equal to the specified number", Nothing)
    End Sub

#End Region

#Region " Methods "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_NumericParam(args(0), True)

      If args(0).Type = GH_VariantType.double Then
        ' For example, Floor(-2.5) is -3, returned as an int. Results outside the Int32 range
        ' stay double.
        Return WholeNumberVariant(Math.Floor(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        Return New GH_Variant(args(0)._Int)
      ElseIf args(0).Type = GH_VariantType.complex Then
        ' Each complex part is floored on its own, so (2.5, -0.5i) becomes (2, -1i). The result
        ' stays complex rather than becoming an int.
        Return New GH_Variant(New Complex(Math.Floor(args(0)._Complex.Real), Math.Floor(args(0)._Complex.Imaginary)))
      Else
        Throw New GH_SignatureException(args, Me.FriendlyName)
      End If
    End Function
#End Region

  End Class

End Namespace
