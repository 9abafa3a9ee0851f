' Implements Round with an optional digit count d. It applies to doubles, to each part of a
' complex value and to each coordinate of a point. Ints come back unchanged, and any other type
' raises a signature exception.
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Expressions.Functions
  Friend Class FunctionRound : Inherits GH_ParserFunction

#Region " Constructors "
    Sub New()
      MyBase.New("Round", "Round(x[, d])", "Rounds a floating point number to the specific decimal places", Nothing)
    End Sub

#End Region

#Region " Methods "
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1, 2)

      ' With a single argument d stays 0, so Round(2.567) gives 3.
      Dim decimal_point As Integer = 0
      If args.Count = 2 Then
        If Not args(1).IsNumeric Then Throw New GH_SolverException(String.Format("You must supply a numeric decimal rounding value for the {0} function.", Me.FriendlyName))
        ' d is read through _Int, then clamped to 0–15. So -2 becomes 0 and 20 becomes 15.
        decimal_point = args(1)._Int

        'clip
        decimal_point = Math.Max(decimal_point, 0)
        ' 15 is the largest digit count that Math.Round accepts; a larger value would throw.
        decimal_point = Math.Min(decimal_point, 15)

      End If

      If args(0).Type = GH_VariantType.double Then
        ' Math.Round rounds halves to even here, so Round(2.5) gives 2 and Round(3.5) gives 4.
        Return New GH_Variant(Math.Round(args(0)._Double, decimal_point))
      ElseIf args(0).Type = GH_VariantType.int Then
        ' Ints have no fraction, so d has no effect on them.
        Return New GH_Variant(args(0)._Int)
      ElseIf args(0).Type = GH_VariantType.complex Then
        Return New GH_Variant(New Complex(Math.Round(args(0)._Complex.Real, decimal_point), Math.Round(args(0)._Complex.Imaginary, decimal_point)))
      ElseIf args(0).Type = GH_VariantType.point Then
        ' Each coordinate is rounded on its own, so the point (1.26, 2.04, 3.0) with d = 1 becomes
        ' (1.3, 2.0, 3.0).
        Return New GH_Variant(New Rhino.Geometry.Point3d(Math.Round(args(0)._Point.X, decimal_point), Math.Round(args(0)._Point.Y, decimal_point), Math.Round(args(0)._Point.Z, decimal_point)))
      Else
        Throw New GH_SignatureException(args, Me.FriendlyName)
      End If
    End Function
#End Region

  End Class

End Namespace
