' Implements the expression function Abs. It takes the absolute value of a double, int, complex or
' point argument and raises a signature exception for any other type.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionAbsolute : Inherits GH_ParserFunction

#Region " Constructors "
    Sub New()
      MyBase.New("Abs", "Abs(x)", "Returns the absolute value of a specified number or vector", Nothing)
    End Sub

#End Region

#Region " Methods "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)

      If args(0).Type = GH_VariantType.double Then
        Return New GH_Variant(Math.Abs(args(0)._Double))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' For ints, Math.Abs keeps the int type, so Abs(-7) returns the int 7.
        Return New GH_Variant(Math.Abs(args(0)._Int))
      ElseIf args(0).Type = GH_VariantType.complex Then
        ' Complex and point inputs are handled per component, not as a magnitude: Abs of (-3, 4i)
        ' gives (3, 4i), not 5.
        Return New GH_Variant(New Complex(Math.Abs(args(0)._Complex.Real), Math.Abs(args(0)._Complex.Imaginary)))
      ElseIf args(0).Type = GH_VariantType.point Then
        Return New GH_Variant(New Rhino.Geometry.Point3d(Math.Abs(args(0)._Point.X), Math.Abs(args(0)._Point.Y), Math.Abs(args(0)._Point.Z)))
      Else
        Throw New GH_SignatureException(args, Me.FriendlyName)
      End If
    End Function
#End Region

  End Class

End Namespace
