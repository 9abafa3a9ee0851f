Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace ComplexComponents
	''' <summary>
	''' Each class in this file only overrides the per-value operation; parameter registration and
	''' solving come from AbstractComplexOperator (two operands) or AbstractComplexFunction (one
	''' operand).
	''' </summary>
	Public Class Component_Addition_OBSOLETE
		Inherits AbstractComplexOperator

		''' <summary>
		''' The five strings go unchanged to the AbstractComplexOperator constructor; every
		''' constructor below passes them in the same order: long name, short name, description,
		''' "Complex", and a final string that differs between groups of classes.
		''' </summary>
		Public Sub New()
			MyBase.New("Addition", "Add", "Add two complex numbers.", "Complex", "Operators")
		End Sub

		''' <summary>
		''' The base class supplies both operands. Addition is commutative; for example (1+2i) +
		''' (3-1i) gives 4+1i, whichever input holds which value.
		''' </summary>
		Protected Overrides Function PerformOperation(A As Complex, B As Complex) As Complex
			Return A + B
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				' Hidden keeps the component off the toolbar, but it can still be created when a
				' saved definition refers to it.
				Return GH_Exposure.hidden
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				' Saved definitions identify a component by this GUID. Changing it, or reusing it
				' in another class, stops existing files from matching this component. The same
				' rule applies to every GUID in this file.
				Return New Guid("{58669268-A825-4688-8072-7D3508FCF91C}")
			End Get
		End Property
		''' <summary>
		''' No bitmap is supplied here or in any class below, so each component shows whatever
		''' Grasshopper draws when Icon returns Nothing.
		''' </summary>
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
	End Class
	''' <summary>
	''' This class has the same layout as the addition class; only its strings, its GUID and the
	''' operation in PerformOperation differ.
	''' </summary>
	Public Class Component_Subtraction_OBSOLETE
		Inherits AbstractComplexOperator

		Public Sub New()
			MyBase.New("Subtraction", "Minus", "Subtract two complex numbers.", "Complex", "Operators")
		End Sub

		''' <summary>
		''' For example, (5+3i) minus (2+1i) is 3+2i; with the inputs swapped the result is -3-2i.
		''' </summary>
		Protected Overrides Function PerformOperation(A As Complex, B As Complex) As Complex
			' Operand order matters here. The result is A minus B, so swapping the inputs negates
			' it. Addition and multiplication give the same result either way round.
			Return A - B
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{BABECCA6-9813-4146-B150-CD72F743E47C}")
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
	End Class
	Public Class Component_Multiplication_OBSOLETE
		Inherits AbstractComplexOperator

		Public Sub New()
			MyBase.New("Multiplication", "Multiply", "Multiply two complex numbers.", "Complex", "Operators")
		End Sub

		''' <summary>
		''' Complex multiplication is commutative. For example, (1+2i)(3-1i) expands to 3 - i + 6i -
		''' 2i², which is 5+5i because i² is -1.
		''' </summary>
		Protected Overrides Function PerformOperation(A As Complex, B As Complex) As Complex
			Return A * B
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		''' <summary>
		''' Icon comes before ComponentGuid in this class, unlike in the first two classes.
		''' Overrides are matched by name, so the order of members has no effect.
		''' </summary>
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{2F643AB6-B9A4-4923-B3DA-F9D52B0CBA14}")
			End Get
		End Property
	End Class
	Public Class Component_Division_OBSOLETE
		Inherits AbstractComplexOperator

		Public Sub New()
			MyBase.New("Division", "Divide", "Divide two complex numbers.", "Complex", "Operators")
		End Sub

		''' <summary>
		''' For example, (1+2i)/(1+1i) equals (1+2i)(1-1i)/2, which is (3+1i)/2, or 1.5+0.5i.
		''' Nothing here tests for a zero divisor, so the result for B = 0 is whatever the Complex
		''' division operator gives.
		''' </summary>
		Protected Overrides Function PerformOperation(A As Complex, B As Complex) As Complex
			' A is the dividend and B the divisor. Swapping the inputs gives the reciprocal, not
			' the same value.
			Return A / B
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{CB4EC4A1-F48E-4685-B58C-72ED27B53681}")
			End Get
		End Property
	End Class
	Public Class Component_Power_OBSOLETE
		Inherits AbstractComplexOperator

		Public Sub New()
			' Unlike the four arithmetic operators, this constructor passes "Polynomials" rather
			' than "Operators" as its last string, the same as the logarithm class at the end.
			MyBase.New("Power", "Pow", "Raise a complex number to a complex power.", "Complex", "Polynomials")
		End Sub

		''' <summary>
		''' On the principal branch, for example, i raised to the power i is e^(-pi/2), about
		''' 0.2079, which is a purely real result.
		''' </summary>
		Protected Overrides Function PerformOperation(A As Complex, B As Complex) As Complex
			' A is the base and B the exponent, so the inputs are not interchangeable. A complex
			' power is multi-valued in general; which value is returned is decided by
			' Complex.Power, not here.
			Return A.Power(B)
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{2D6CB24F-DA89-4fab-BE0F-E5D439E0217A}")
			End Get
		End Property
	End Class
	''' <summary>
	''' This is the first single-input class. AbstractComplexFunction supplies one operand, so
	''' PerformOperation takes only x, and the rest of the classes follow this pattern.
	''' </summary>
	Public Class Component_Sin_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("Sine", "Sin", "Compute the sine of a complex angle.", "Complex", "Trig")
		End Sub

		''' <summary>
		''' When x has no imaginary part this matches the ordinary real sine. For x = i the result
		''' is i times sinh(1), about 1.1752i, so a complex sine is not bounded by 1.
		''' </summary>
		Protected Overrides Function PerformOperation(x As Complex) As Complex
			Return x.Sin()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{C53932EB-7C8C-4825-AE98-E36BBA97232D}")
			End Get
		End Property
	End Class
	Public Class Component_Cos_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("Cosine", "Cos", "Compute the cosine of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Cosine of a purely imaginary input is real. For example, cos(i) is cosh(1), about
			' 1.5431, which is greater than 1.
			Return x.Cos()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{7874F26C-6F76-4da8-B527-2D567184B2BD}")
			End Get
		End Property
	End Class
	Public Class Component_Tan_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("Tangent", "Tan", "Compute the tangent of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Tangent is sine over cosine, so near the zeros of cosine, such as pi/2, the
			' magnitude grows without bound. What an exact zero of cosine yields depends on
			' Complex.Tan.
			Return x.Tan()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{0BC93049-E1A7-44b5-8068-C7DDC85A9F46}")
			End Get
		End Property
	End Class
	Public Class Component_ASin_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("ArcSine", "ASin", "Compute the arc-sine of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Inverse sine is multi-valued, and the branch is chosen inside Complex.ASin. A real
			' input outside -1 to 1 gives a complex result; asin(2) has real part pi/2, about
			' 1.5708, and an imaginary part of magnitude about 1.3170.
			Return x.ASin()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{F18091E9-3264-4dd4-9BA6-32C77FCA0AC0}")
			End Get
		End Property
	End Class
	Public Class Component_ACos_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("ArcCosine", "ACos", "Compute the arc-cosine of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' On the principal branch acos(x) equals pi/2 minus asin(x), so acos(0) is about
			' 1.5708 and acos(1) is 0. The branch is chosen by Complex.ACos.
			Return x.ACos()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{8640C519-9BF6-4e9a-A108-75F9D89B2C58}")
			End Get
		End Property
	End Class
	Public Class Component_ATan_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("ArcTangent", "ATan", "Compute the arc-tangent of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Inverse tangent has no finite value at x = i or x = -i. What is returned for those
			' inputs, and which branch is used elsewhere, is decided by Complex.ATan.
			Return x.ATan()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{4E8AAD42-9111-470c-9ACD-7AE365D8BBA4}")
			End Get
		End Property
	End Class
	Public Class Component_Secant_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("Secant", "Sec", "Compute the secant of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Secant is the reciprocal of cosine, so the secant of 0 is 1 and the value is
			' unbounded wherever cosine is zero, for example at pi/2.
			Return x.Secant()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{D879E74C-6FE3-4cbf-B3FA-60A7C48B73E7}")
			End Get
		End Property
	End Class
	Public Class Component_Cosecant_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("Cosecant", "Cosec", "Compute the co-secant of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Cosecant is the reciprocal of sine, so x = 0 has no finite cosecant. The result for
			' that input comes from Complex.Cosecant, not from this component.
			Return x.Cosecant()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{99197A17-D5C7-419b-ACDE-ECA2737F3C58}")
			End Get
		End Property
	End Class
	Public Class Component_CoTangent_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			MyBase.New("CoTangent", "Cotan", "Compute the co-tangent of a complex angle.", "Complex", "Trig")
		End Sub

		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' Cotangent is cosine over sine. It is zero at pi/2 and has no finite value at 0 or
			' any multiple of pi, where sine vanishes.
			Return x.CoTan()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{39461433-AC44-4298-94A9-988F983E347C}")
			End Get
		End Property
	End Class
	Public Class Component_NaturalLogarithm_OBSOLETE
		Inherits AbstractComplexFunction

		Public Sub New()
			' Like Power, this constructor passes "Polynomials" as its last string instead of
			' "Trig", even though it takes one operand.
			MyBase.New("Logarithm", "Ln", "Compute the natural logarithm of a complex number.", "Complex", "Polynomials")
		End Sub

		''' <summary>
		''' For example, ln(e) is 1, and on the principal branch ln(-1) is pi times i. Zero has no
		''' logarithm, so the result for x = 0 comes from Complex.Log.
		''' </summary>
		Protected Overrides Function PerformOperation(x As Complex) As Complex
			' The complex logarithm is multi-valued. Which branch is returned is decided by
			' Complex.Log, not by this component.
			Return x.Log()
		End Function

		Public Overrides ReadOnly Property Exposure() As GH_Exposure
			Get
				Return GH_Exposure.hidden
			End Get
		End Property
		Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
			Get
				Return Nothing
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As Guid
			Get
				Return New Guid("{BC4A27FC-CBB9-4802-BD4A-17AB33AD1826}")
			End Get
		End Property
	End Class
End Namespace
