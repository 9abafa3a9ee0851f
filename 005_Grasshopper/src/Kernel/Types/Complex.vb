' Complex numbers as a mutable value type holding a real and an imaginary double, with arithmetic
' operators that also accept a plain double on either side. Division by a zero divisor returns
' Infinity instead of producing NaN. Most functions take a real-only shortcut when the imaginary
' part is zero. Inverse trigonometry, Power and Root are all built on Log, Exponential, SquareRoot
' and Square, so changes to those functions spread to the rest.
Imports Rhino

Namespace Grasshopper.Kernel.Types

  Public Structure Complex


    ''' <summary>
    ''' A default-initialised structure has both fields at zero, which equals Zero.
    ''' </summary>
    Private m_real As Double
    Private m_imag As Double

    Public Sub New(real_component As Double)
      m_real = real_component
      m_imag = 0
    End Sub

    Public Sub New(real_component As Double, imaginary_component As Double)
      m_real = real_component
      m_imag = imaginary_component
    End Sub

    Public Overrides Function GetHashCode() As Integer
      ' Component hashes are combined by XOR, so swapping the real and imaginary values, e.g.
      ' (1,2) and (2,1), gives the same hash.
      Return m_real.GetHashCode() Xor m_imag.GetHashCode()
    End Function

#Region "Static Constructors"

    Public Shared ReadOnly Property [NaN] As Complex
      Get
        Return New Complex(Double.NaN, Double.NaN)
      End Get
    End Property

    Public Shared ReadOnly Property Zero As Complex
      Get
        Return New Complex(0, 0)
      End Get
    End Property

    Public Shared ReadOnly Property ComplexUnit As Complex
      Get
        Return New Complex(0, 1)
      End Get
    End Property

    ''' <summary>
    ''' Returns a directional infinity.
    ''' </summary>
    Public Shared ReadOnly Property Infinity As Complex
      Get
        ' Both parts are positive infinity; this is what every division operator returns for a
        ' zero divisor.
        Return New Complex(Double.PositiveInfinity, Double.PositiveInfinity)
      End Get
    End Property

    ''' <summary>
    ''' Returns a directional infinity.
    ''' </summary>
    Public Shared ReadOnly Property NegativeInfinity As Complex
      Get
        Return New Complex(Double.NegativeInfinity, Double.NegativeInfinity)
      End Get
    End Property

#End Region

#Region "Operators"

    Public Shared Operator +(summand As Complex) As Complex
      Return summand
    End Operator

    Public Shared Operator -(subtrahend As Complex) As Complex
      Return New Complex(-subtrahend.m_real, -subtrahend.m_imag)
    End Operator

    Public Shared Operator +(A As Complex, B As Complex) As Complex
      Return New Complex(A.m_real + B.m_real, A.m_imag + B.m_imag)
    End Operator

    Public Shared Operator -(A As Complex, B As Complex) As Complex
      Return New Complex(A.m_real - B.m_real, A.m_imag - B.m_imag)
    End Operator

    Public Shared Operator +(A As Complex, B As Double) As Complex
      Return New Complex(A.m_real + B, A.m_imag)
    End Operator

    Public Shared Operator -(A As Complex, B As Double) As Complex
      Return New Complex(A.m_real - B, A.m_imag)
    End Operator

    Public Shared Operator +(A As Double, B As Complex) As Complex
      Return New Complex(B.m_real + A, B.m_imag)
    End Operator

    Public Shared Operator -(A As Double, B As Complex) As Complex
      ' A double minus a complex subtracts the real part and negates the imaginary part, e.g. 5 -
      ' (1+2i) = 4-2i.
      Return New Complex(A - B.m_real, -B.m_imag)
    End Operator

    Public Shared Operator *(A As Complex, B As Complex) As Complex
      ' (a+bi)(c+di) = (ac-bd) + (ad+bc)i; e.g. (1+2i)(3+4i) = -5+10i.
      Return New Complex(A.m_real * B.m_real - A.m_imag * B.m_imag, A.m_real * B.m_imag + A.m_imag * B.m_real)
    End Operator

    Public Shared Operator *(A As Complex, B As Double) As Complex
      Return New Complex(A.m_real * B, A.m_imag * B)
    End Operator

    Public Shared Operator *(A As Double, B As Complex) As Complex
      Return New Complex(B.m_real * A, B.m_imag * A)
    End Operator

    Public Shared Operator /(dividend As Complex, divisor As Complex) As Complex

      ' A zero divisor, including 0/0, returns Infinity rather than NaN.
      If divisor.IsZero Then Return Infinity

      ' Multiplies by the divisor's conjugate and scales by 1/|d|²; e.g. (1+2i)/(3+4i): x = 1/25,
      ' giving 0.44 + 0.08i.
      Dim x As Double = 1.0 / divisor.ModulusSquared()

      Return New Complex((dividend.m_real * divisor.m_real + dividend.m_imag * divisor.m_imag) * x, (dividend.m_imag * divisor.m_real - dividend.m_real * divisor.m_imag) * x)

    End Operator

    Public Shared Operator /(dividend As Complex, divisor As Double) As Complex

      If divisor = 0 Then Return Infinity

      Return New Complex(dividend.m_real / divisor, dividend.m_imag / divisor)

    End Operator

    Public Shared Operator /(dividend As Double, divisor As Complex) As Complex

      If divisor.IsZero Then Return Infinity

      ' d/(a+bi) = d(a-bi)/(a²+b²); e.g. 2/(1+i) has x = 2 and gives 1 - i.
      Dim x As Double = divisor.ModulusSquared()

      Return New Complex(dividend * divisor.m_real / x, -dividend * divisor.m_imag / x)

    End Operator

#End Region

#Region "Properties"

    Public Property Real As Double
      Get
        Return m_real
      End Get
      Set(value As Double)
        m_real = value
      End Set
    End Property

    Public Property Imaginary As Double
      Get
        Return m_imag
      End Get
      Set(value As Double)
        m_imag = value
      End Set
    End Property

    ''' <summary>
    ''' Check each component is a valid number (IsValidDouble).
    ''' </summary>
    ''' <returns>True if complex number is valid, false otherwise.</returns>
    Public ReadOnly Property IsValid As Boolean
      Get
        Return RhinoMath.IsValidDouble(m_real) AndAlso RhinoMath.IsValidDouble(m_imag)
      End Get
    End Property
    ''' <summary>
    ''' Return true if both components of the complex number are zero.
    ''' </summary>
    Public ReadOnly Property IsZero As Boolean
      Get
        Return m_real = 0 AndAlso m_imag = 0
      End Get
    End Property
    ''' <summary>
    ''' Return true if the imaginary component of the complex number is zero.
    ''' </summary>
    Public ReadOnly Property IsReal As Boolean
      Get
        Return m_imag = 0
      End Get
    End Property
    ''' <summary>
    ''' Returns true, if complex number is real and non-negative.
    ''' </summary>
    Public ReadOnly Property IsRealNonNegative As Boolean
      Get
        Return m_imag = 0 AndAlso m_real >= 0
      End Get
    End Property

    Public Property Argument As Double
      Get
        ' Negative reals return exactly pi and non-negative reals, zero included, return 0.
        ' Everything else uses Atan2, e.g. (0,1) gives pi/2.
        If IsReal AndAlso m_real < 0 Then

          Return Math.PI

        ElseIf IsRealNonNegative Then

          Return 0

        End If

        Return Math.Atan2(m_imag, m_real)
      End Get
      Set(value As Double)
        ' The setter keeps the current modulus and rotates to the new angle, so a zero number
        ' stays zero whatever angle is set.
        Dim z As Double = Modulus()
        m_real = Math.Cos(value) * z
        m_imag = Math.Sin(value) * z
      End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Modulus of the complex number - the magnitude of the vector sum.
    ''' </summary>
    Public Function Modulus() As Double
      Return Math.Sqrt(ModulusSquared())
    End Function

    ''' <summary>
    ''' Squared modulus.
    ''' </summary>
    Public Function ModulusSquared() As Double
      Return (m_real * m_real) + (m_imag * m_imag)
    End Function

    Public Function Sin() As Complex

      ' The shortcut matches the general formula, because cosh(0) = 1 and sinh(0) = 0.
      If IsReal Then

        Return New Complex(Math.Sin(m_real), 0)

      End If

      Return New Complex(Math.Sin(m_real) * Math.Cosh(m_imag), Math.Cos(m_real) * Math.Sinh(m_imag))

    End Function

    Public Function ASin() As Complex

      ' Computes asin z = -i·log(sqrt(1-z²) + iz) on the principal branches of SquareRoot and Log.
      Dim [i] As Complex = -ComplexUnit
      Dim x As Complex = 1.0 - Square()

      x = x.SquareRoot() + ComplexUnit * Me

      Return [i] * x.Log()

    End Function

    Public Function Secant() As Complex

      If IsReal Then

        Return New Complex(1 / (Math.Cos(m_real)), 0)

      End If

      Dim cosre As Double = Math.Cos(m_real)
      Dim sinhim As Double = Math.Sinh(m_imag)
      ' den equals |cos z|², so the result is the conjugate of cos z divided by its squared
      ' modulus.
      Dim den As Double = cosre * cosre + sinhim * sinhim

      Return New Complex(cosre * Math.Cosh(m_imag) / den, Math.Sin(m_real) * sinhim / den)

    End Function

    Public Function Cos() As Complex

      If IsReal Then

        Return New Complex(Math.Cos(m_real))

      End If

      Return New Complex(Math.Cos(m_real) * Math.Cosh(m_imag), -Math.Sin(m_real) * Math.Sinh(m_imag))

    End Function

    Public Function ACos() As Complex

      ' Computes acos z = -i·log(z + i·sqrt(1-z²)).
      Dim [i] As Complex = -ComplexUnit

      Dim x As Complex = 1.0 - Square()

      x = Me + ComplexUnit * x.SquareRoot()

      Return [i] * x.Log()

    End Function

    Public Function Cosecant() As Complex

      If IsReal Then

        Return New Complex(1 / Math.Sin(m_real), 0)

      End If

      Dim sinre As Double = Math.Sin(m_real)
      Dim sinhim As Double = Math.Sinh(m_imag)
      ' den equals |sin z|², making this the conjugate of sin z over its squared modulus.
      Dim den As Double = sinre * sinre + sinhim * sinhim

      Return New Complex(sinre * Math.Cosh(m_imag) / den, -Math.Cos(m_real) * sinhim / den)

    End Function

    Public Function Tan() As Complex

      If IsReal Then

        Return New Complex(Math.Tan(m_real), 0)

      End If

      Dim cosre As Double = Math.Cos(m_real)
      Dim sinhim As Double = Math.Sinh(m_imag)
      ' Shares Secant's denominator |cos z|².
      Dim den As Double = cosre * cosre + sinhim * sinhim

      Return New Complex(Math.Sin(m_real) * cosre / den, sinhim * Math.Cosh(m_imag) / den)

    End Function

    Public Function ATan() As Complex

      ' i·z is formed directly as i(a+bi) = -b+ai; then atan z = (i/2)(log(1-iz) - log(1+iz)).
      Dim iz As New Complex(-m_imag, m_real)

      Return New Complex(0, 0.5) * ((1.0 - iz).Log() - (1.0 + iz).Log())

    End Function

    Public Function CoTan() As Complex

      If IsReal Then

        Return New Complex(1 / Math.Tan(m_real), 0)

      End If

      Dim sinre As Double = Math.Sin(m_real)
      Dim sinhim As Double = Math.Sinh(m_imag)
      ' den equals |sin z|².
      Dim den As Double = sinre * sinre + sinhim * sinhim

      Return New Complex(sinre * Math.Cos(m_real) / den, -sinhim * Math.Cosh(m_imag) / den)

    End Function

    Public Function Exponential() As Complex

      Dim expre As Double = Math.Exp(m_real)

      If IsReal Then

        Return New Complex(expre)

      End If

      ' Computes exp(a)·(cos b + i·sin b).
      Return New Complex(expre * Math.Cos(m_imag), expre * Math.Sin(m_imag))

    End Function

    Public Function Log() As Complex

      ' Non-negative reals use Math.Log, so zero yields negative infinity. Otherwise ln|z| =
      ' 0.5·ln|z|² and the angle comes from Argument, e.g. log(-1) = (0, pi).
      If IsRealNonNegative Then

        Return New Complex(Math.Log(m_real))

      End If

      Return New Complex(0.5 * Math.Log(ModulusSquared()), Argument)

    End Function

    Public Function Log10() As Complex

      If IsRealNonNegative Then

        Return New Complex(Math.Log10(m_real))

      End If

      ' The imaginary part is divided by ln 10 to convert the natural-log angle to base 10.
      Return New Complex(0.5 * Math.Log10(ModulusSquared()), Argument / Math.Log(10))

    End Function

    ''' <summary>
    ''' Returns the value of the complex number raised to the exponent power.
    ''' </summary>
    Public Function Power(exponent As Complex) As Complex

      ' Cases for a zero base: 0^0 = 1, and an exponent with positive real part gives 0. A
      ' negative real exponent gives real +infinity, and a negative complex exponent gives
      ' Infinity. An exponent with zero real part and non-zero imaginary part gives NaN.
      If IsZero Then

        If exponent.IsZero Then

          Return New Complex(1)

        ElseIf exponent.m_real > 0 Then

          Return Zero

        ElseIf exponent.m_real < 0 Then

          If exponent.m_imag = 0 Then

            Return New Complex(Double.PositiveInfinity, 0)

          End If

          Return Infinity

        End If

        Return NaN
      End If

      ' Principal value exp(w·log z); e.g. (-1)^0.5: log(-1) = (0, pi), times 0.5 is (0, pi/2),
      ' and its exponential is about (6e-17, 1).
      Return (exponent * Log()).Exponential()

    End Function

    ''' <summary>
    ''' Returns the @rootexponent root of the complex number...
    ''' </summary>
    ''' <param name="rootexponent">Root exponent.</param>
    Public Function Root(rootexponent As Complex) As Complex
      ' Takes the reciprocal through the double-by-complex division, so a zero root exponent
      ' becomes Infinity before Power runs.
      Return Power(1 / rootexponent)
    End Function

    Public Function Square() As Complex

      If IsReal Then

        Return New Complex(m_real * m_real)

      End If

      Return New Complex(m_real * m_real - m_imag * m_imag, 2 * m_real * m_imag)

    End Function

    Public Function SquareRoot() As Complex

      ' Non-negative reals shortcut to Math.Sqrt. Otherwise the half-angle form gives real part
      ' sqrt((r+a)/2) and imaginary magnitude sqrt((r-a)/2), e.g. 3+4i: r = 5, giving 2+i.
      If IsRealNonNegative Then

        Return New Complex(Math.Sqrt(m_real))

      End If

      Dim radius As Double = Modulus()

      ' Negative reals take the positive-imaginary branch, so sqrt(-4) = 2i, not -2i.
      If m_imag > 0 OrElse (m_imag = 0 AndAlso m_real < 0) Then

        Return New Complex(Math.Sqrt(0.5) * Math.Sqrt(radius + m_real), Math.Sqrt(0.5) * Math.Sqrt(radius - m_real))

      End If

      Return New Complex(Math.Sqrt(0.5) * Math.Sqrt(radius + m_real), -Math.Sqrt(0.5) * Math.Sqrt(radius - m_real))

    End Function

#End Region

  End Structure

End Namespace
