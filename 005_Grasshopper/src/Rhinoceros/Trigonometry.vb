Imports System
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Rhinoceros
	Friend Module Trigonometry

#Region "Constants"

		''' <summary> The number of radians in 1/2 of a circle. </summary>
		Public Const Radians As Double = Math.PI

		''' <summary> The number of degrees in 1/2 of a circle. </summary>
		Public Const Degrees As Double = 180.0

#End Region

#Region "π radians conversion"

		''' <summary> Computes the sine of <paramref name="x"/>, measured in π radians. </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Public Function SinPi(ByVal x As Double) As Double
			' x is in units of π: SinPi(0.5) = Sin(π/2) = 1.
			Return Math.Sin(x * Trigonometry.Radians)
		End Function

		''' <summary> Computes the arc sine of <paramref name="x"/>, in π radians. </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Public Function AsinPi(ByVal x As Double) As Double
			' The result is in units of π: AsinPi(1) = 0.5.
			Return Math.Asin(x) / Trigonometry.Radians
		End Function

		''' <summary> Computes the cosine of <paramref name="x"/>, measured in π radians. </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Public Function CosPi(ByVal x As Double) As Double
			Return Math.Cos(x * Trigonometry.Radians)
		End Function

		''' <summary> Computes the arc cosine of <paramref name="x"/>, in π radians. </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Public Function AcosPi(ByVal x As Double) As Double
			Return Math.Acos(x) / Trigonometry.Radians
		End Function

		''' <summary>
		''' Returns the angle whose tangent is the quotient of two specified numbers.
		''' </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Public Function Atan2Pi(ByVal x As Double, ByVal y As Double) As Double
			' The first argument is the numerator of the tangent: Atan2Pi(1, 0) = 0.5.
			Return Math.Atan2(x, y) / Trigonometry.Radians
		End Function

#End Region

#Region "Wraparound"

		''' <summary> Copies the sign from the second argument to the first. </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Private Function CopySign(ByVal magnitude As Double, ByVal sign As Double) As Double
			' Clears the sign bit of magnitude and ORs in the sign bit of sign. And binds tighter
			' than Or.
			Return BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(magnitude) And Long.MaxValue Or BitConverter.DoubleToInt64Bits(sign) And Long.MinValue)
		End Function

		''' <summary>
		''' Maps the <paramref name="degrees"/> argument into the range [0, 360)
		''' </summary>
		Public Function NormalizeDegrees360(ByVal degrees As Double) As Double
			' Examples: -30 gives Ceiling(0.083) = 1, so 330. 370 gives Ceiling(-1.03) = -1, so
			' 10. 360 gives 0.
			Dim cycleMultiplier As Double = Math.Ceiling(-degrees / 360.0)
			Return degrees + cycleMultiplier * 360.0
		End Function

		''' <summary>
		''' Maps the <paramref name="degrees"/> argument into the range [-90, 90)
		''' </summary>
		Public Function WrapDegrees90(ByVal degrees As Double) As Double
			' The remainder lies in [-180, 180]. The fold then reflects about ±90: 120 gives
			' Min(120, 60) = 60, and -150 gives -30.
			degrees = Math.IEEERemainder(degrees, 360.0)
			Dim absDegrees As Double = Math.Abs(degrees)
			Return Trigonometry.CopySign(Math.Min(absDegrees, Trigonometry.Degrees - absDegrees), degrees)
		End Function

		''' <summary>
		''' Maps the <paramref name="degrees"/> argument into the range (-180, 180]
		''' </summary>
		Public Function WrapDegrees180(ByVal degrees As Double) As Double
			' Inputs within ±180, including -180, are returned unchanged. Otherwise 200 gives
			' IEEERemainder(200, 360) = -160.
			If Math.Abs(degrees) <= Trigonometry.Degrees Then Return degrees
			Return Math.IEEERemainder(degrees, 360.0)
		End Function

		''' <summary>
		''' Maps the <paramref name="radians"/> argument into the range [0, 2π )
		''' </summary>
		Public Function NormalizeRadiansTwoPi(ByVal radians As Double) As Double
			' Same scheme as NormalizeDegrees360 with a 2π cycle: -π/2 gives 3π/2.
			Dim num As Double = Math.Ceiling(-radians / (2.0 * Math.PI))
			Return radians + num * 2.0 * Trigonometry.Radians
		End Function

		''' <summary>
		''' Maps the <paramref name="radians"/> argument into the range [-π / 2, π / 2)
		''' </summary>
		Public Function WrapRadiansHalfPi(ByVal radians As Double) As Double
			Dim num As Double = radians / (2.0 * Math.PI)
			' A triangle wave of period 2π: π/4 gives π/4, 3π/4 gives π/4, and π gives 0.
			Return 2.0 * Math.PI * Math.Abs(num + 0.25 - Math.Ceiling(num - 0.25)) - Math.PI / 2
		End Function

#End Region

	End Module
End Namespace
