Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions

Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Provides run-time support for complex numbers in Grasshopper.
  ''' Unifies the treatment of complex values in a vector-like manner.
  ''' </summary>
  Partial Public Class GH_Complex
    Inherits GH_Goo

    Public Sub New()
      m_real = 0
      m_imag = 0
    End Sub
    Public Sub New(ByVal nReal As Double)
      m_real = nReal
      m_imag = 0
    End Sub
    Public Sub New(ByVal nReal As Double, ByVal nImaginary As Double)
      m_real = nReal
      m_imag = nImaginary
    End Sub
    ''' <summary>
    ''' Creates a copy of another complex number
    ''' </summary>
    ''' <param name="nOther">Complex to be duplicated</param>
    Public Sub New(ByVal nOther As GH_Complex)
      ' Throws when nOther is Nothing.
      m_real = nOther.m_real
      m_imag = nOther.m_imag
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return(Me.DuplicateNumber())
    End Function

    ''' <summary>
    ''' Creates a deep duplicate of this complex number.
    ''' </summary>
    ''' <returns>Instance of deep duplicate</returns>
    Public Function DuplicateNumber() As GH_Complex
      Return New GH_Complex(m_real, m_imag)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_ComplexNumberProxy(Me)
    End Function

    ''' <summary>
    ''' Unary plus operator
    ''' </summary>
    ''' <param name="summand"></param>
    ''' <returns></returns>
    Public Shared Operator +(ByVal summand As GH_Complex) As GH_Complex
      ' Returns a copy rather than the operand, so changing the result's settable components
      ' cannot alter the operand.
      Return New GH_Complex(summand)
    End Operator

    ''' <summary>
    ''' Unary minus operator
    ''' </summary>
    ''' <param name="subtrahend"></param>
    ''' <returns></returns>
    Public Shared Operator -(ByVal subtrahend As GH_Complex) As GH_Complex
      Return New GH_Complex(-subtrahend.m_real, -subtrahend.m_imag)
    End Operator

    ''' <summary>
    ''' Binary plus operator - a plus b
    ''' </summary>
    ''' <param name="a">Summand</param>
    ''' <param name="b">Summand</param>
    ''' <returns>Sum of summands</returns>
    Public Shared Operator +(ByVal A As GH_Complex, ByVal B As GH_Complex) As GH_Complex
      ' Every operator builds a new instance and leaves its operands unchanged.
      Return New GH_Complex(A.m_real + B.m_real, A.m_imag + B.m_imag)
    End Operator
    ''' <summary>
    ''' Binary minus operator
    ''' </summary>
    ''' <param name="A">Minuend</param>
    ''' <param name="B">Subtrahend</param>
    ''' <returns></returns>
    Public Shared Operator -(ByVal A As GH_Complex, ByVal B As GH_Complex) As GH_Complex
      Return New GH_Complex(A.m_real - B.m_real, A.m_imag - B.m_imag)
    End Operator

    ''' <summary>
    ''' Binary plus operator - a plus b
    ''' </summary>
    ''' <param name="A">Summand</param>
    ''' <param name="B">Double summand</param>
    ''' <returns>Sum of summands</returns>
    Public Shared Operator +(ByVal A As GH_Complex, ByVal B As Double) As GH_Complex
      Return New GH_Complex(A.m_real + B, A.m_imag)
    End Operator
    ''' <summary>
    ''' Binary minus operator - a minus b
    ''' </summary>
    ''' <param name="A">Minuend</param>
    ''' <param name="B">Double subtrahend</param>
    ''' <returns>Difference </returns>
    Public Shared Operator -(ByVal A As GH_Complex, ByVal B As Double) As GH_Complex
      Return New GH_Complex(A.m_real - B, A.m_imag)
    End Operator

    ''' <summary>
    ''' Binary plus operator - a plus b
    ''' </summary>
    ''' <param name="A">Double summand</param>
    ''' <param name="B">Summand</param>
    ''' <returns>Sum of summands</returns>
    Public Shared Operator +(ByVal A As Double, ByVal B As GH_Complex) As GH_Complex
      Return New GH_Complex(B.m_real + A, B.m_imag)
    End Operator
    ''' <summary>
    ''' Binary minus operator
    ''' </summary>
    ''' <param name="A">Double minuend</param>
    ''' <param name="B">Subtrahend</param>
    ''' <returns>Difference</returns>
    Public Shared Operator -(ByVal A As Double, ByVal B As GH_Complex) As GH_Complex
      ' a - (x + iy) = (a - x) - iy, so the imaginary part is negated.
      Return New GH_Complex(A - B.m_real, -B.m_imag)
    End Operator


    ''' <summary>
    ''' Complex multiplication
    ''' </summary>
    ''' <param name="A">Factor</param>
    ''' <param name="B">Factor</param>
    ''' <returns>Product</returns>
    Public Shared Operator *(ByVal A As GH_Complex, ByVal B As GH_Complex) As GH_Complex
      ' (a + bi)(c + di) = (ac - bd) + (ad + bc)i. Example: (1 + 2i)(3 + 4i) = -5 + 10i.
      Return New GH_Complex(A.m_real * B.m_real - A.m_imag * B.m_imag, A.m_real * B.m_imag + A.m_imag * B.m_real)
    End Operator

    ''' <summary>
    ''' Complex multiplication
    ''' </summary>
    ''' <param name="A">Factor</param>
    ''' <param name="B">Double factor</param>
    ''' <returns>Product</returns>
    Public Shared Operator *(ByVal A As GH_Complex, ByVal B As Double) As GH_Complex
      Return New GH_Complex(A.m_real * B, A.m_imag * B)
    End Operator

    ''' <summary>
    ''' Complex multiplication
    ''' </summary>
    ''' <param name="A">Factor</param>
    ''' <param name="B">Factor</param>
    ''' <returns>Product</returns>
    Public Shared Operator *(ByVal A As Double, ByVal B As GH_Complex) As GH_Complex
      Return New GH_Complex(B.m_real * A, B.m_imag * A)
    End Operator


    ''' <summary>
    ''' Complex division
    ''' </summary>
    ''' <param name="dividend">Dividend</param>
    ''' <param name="divisor">Divisor</param>
    ''' <returns>Quotient</returns>
    Public Shared Operator /(ByVal dividend As GH_Complex, ByVal divisor As GH_Complex) As GH_Complex
      ' A zero divisor yields Infinity instead of NaN. The reciprocal of |b|² is taken once and
      ' applied to the conjugate product: (1 + 2i)/(3 + 4i) gives |b|² = 25 and (11 + 2i)/25 =
      ' 0.44 + 0.08i.
      If divisor.IsZero Then Return GH_Complex.Infinity
      Dim moduluss As Double = 1 / divisor.ModulusSquared
      Return New GH_Complex((dividend.m_real * divisor.m_real + dividend.m_imag * divisor.m_imag) * moduluss, (dividend.m_imag * divisor.m_real - dividend.m_real * divisor.m_imag) * moduluss)
    End Operator

    ''' <summary>
    ''' Complex division
    ''' </summary>
    ''' <param name="dividend">Dividend</param>
    ''' <param name="divisor">Double divisor</param>
    ''' <returns>Quotient</returns>
    Public Shared Operator /(ByVal dividend As GH_Complex, ByVal divisor As Double) As GH_Complex
      ' Zero, including negative zero, returns Infinity rather than the signed infinities or NaN
      ' that plain division would give.
      If (divisor = 0) Then Return GH_Complex.Infinity
      Return New GH_Complex(dividend.m_real / divisor, dividend.m_imag / divisor)
    End Operator

    ''' <summary>
    ''' Complex division
    ''' </summary>
    ''' <param name="dividend">Double dividend</param>
    ''' <param name="divisor">Divisor</param>
    ''' <returns>Quotient</returns>
    Public Shared Operator /(ByVal dividend As Double, ByVal divisor As GH_Complex) As GH_Complex
      If divisor.IsZero Then
        Return Infinity
      End If
      ' a/(x + iy) = a(x - iy)/(x² + y²). Example: 2/(1 + i) = 1 - i.
      Dim divr As Double = divisor.ModulusSquared
      Return New GH_Complex(dividend * divisor.m_real / divr, -dividend * divisor.m_imag / divr)
    End Operator


    ''' <summary>
    ''' Complexified infinity, north pole of the Riemann sphere
    ''' </summary>
    ''' <returns>Infinity</returns>
    Public Shared Function Infinity() As GH_Complex
      ' Both parts are infinite but not NaN, so IsValid still reports True for this value.
      Return New GH_Complex(Double.PositiveInfinity, Double.PositiveInfinity)
    End Function

    ''' <summary>
    ''' Complex unit, positive square root of minus unity
    ''' </summary>
    ''' <returns>Complex unit</returns>
    Public Shared Function ComplexUnit() As GH_Complex
      Return New GH_Complex(0, 1)
    End Function

    ''' <summary>
    ''' Modulus, distance from zero
    ''' </summary>
    ''' <returns>Modulus of this complex number.</returns>
    Public Function Modulus() As Double
      Return Math.Sqrt(Me.ModulusSquared)
    End Function

    ''' <summary>
    ''' Square of the modulus
    ''' </summary>
    ''' <returns>Squared modulus</returns>
    Public Function ModulusSquared() As Double
      ' Squaring overflows to infinity once a component exceeds about 1.34e154, which makes
      ' Modulus infinite too.
      Return m_real * m_real + m_imag * m_imag
    End Function

    ''' <summary>
    ''' Evaluates the sine function
    ''' </summary>
    ''' <returns>Sine</returns>
    Public Function Sin() As GH_Complex
      ' The real shortcut skips Cosh and Sinh, which would give factors 1 and 0 there anyway. In
      ' general sin(x + iy) = sin x cosh y + i cos x sinh y.
      If IsReal Then Return New GH_Complex(Math.Sin(m_real), 0)
      Return New GH_Complex(Math.Sin(m_real) * Math.Cosh(m_imag), Math.Cos(m_real) * Math.Sinh(m_imag))
    End Function

    ''' <summary>
    ''' Evaluates the inverse sine function
    ''' </summary>
    ''' <returns>Inverse sine</returns>
    Public Function ASin() As GH_Complex
      ' Principal branch: asin z = -i ln(sqrt(1 - z²) + iz), built from SquareRoot and ELogarithm.
      Return -GH_Complex.ComplexUnit * ((1 - Me.Square).SquareRoot + GH_Complex.ComplexUnit * Me).ELogarithm
    End Function

    ''' <summary>
    ''' Evaluates the secant function
    ''' </summary>
    ''' <returns>Secant</returns>
    Public Function Secant() As GH_Complex
      ' The conjugate of cos z is divided by |cos z|², and |cos z|² = cos²x + sinh²y.
      If (Me.IsReal) Then Return New GH_Complex(1 / Math.Cos(m_real), 0)
      Dim n As Double = Math.Cos(m_real)
      Dim m As Double = Math.Sinh(m_imag)
      Dim common As Double = n * n + m * m
      Return New GH_Complex(n * Math.Cosh(m_imag) / common, Math.Sin(m_real) * m / common)
    End Function

    ''' <summary>
    ''' Evaluates the cosine function
    ''' </summary>
    ''' <returns>Cosine</returns>
    Public Function Cos() As GH_Complex
      If (Me.IsReal) Then Return New GH_Complex(Math.Cos(m_real), 0)
      Return New GH_Complex(Math.Cos(m_real) * Math.Cosh(m_imag), -Math.Sin(m_real) * Math.Sinh(m_imag))
    End Function

    ''' <summary>
    ''' Evaluates the inverse cosine function
    ''' </summary>
    ''' <returns>Inverse cosine</returns>
    Public Function ACos() As GH_Complex
      ' acos z = -i ln(z + i sqrt(1 - z²)).
      Return -GH_Complex.ComplexUnit * (Me + GH_Complex.ComplexUnit * (1 - Me.Square).SquareRoot).ELogarithm
    End Function

    ''' <summary>
    ''' Evaluates the cosecant function
    ''' </summary>
    ''' <returns>Cosecant</returns>
    Public Function Cosecant() As GH_Complex
      ' The conjugate of sin z is divided by |sin z|², and |sin z|² = sin²x + sinh²y.
      If (Me.IsReal) Then Return New GH_Complex(1 / Math.Sin(m_real), 0)
      Dim n As Double = Math.Sin(m_real)
      Dim m As Double = Math.Sinh(m_imag)
      Dim common As Double = n * n + m * m
      Return New GH_Complex(n * Math.Cosh(m_imag) / common, -Math.Cos(m_real) * m / common)
    End Function

    ''' <summary>
    ''' Evaluates the tangent function
    ''' </summary>
    ''' <returns>Tangent</returns>
    Public Function Tan() As GH_Complex
      ' This equals (sin 2x + i sinh 2y)/(cos 2x + cosh 2y) with numerator and denominator halved;
      ' ImaginaryComponent is the same value as m_imag.
      If (Me.IsReal) Then Return New GH_Complex(Math.Tan(m_real), 0)
      Dim n As Double = Math.Cos(m_real)
      Dim m As Double = Math.Sinh(m_imag)
      Dim common As Double = n * n + m * m
      Return New GH_Complex(Math.Sin(m_real) * n / common, m * Math.Cosh(ImaginaryComponent) / common)
    End Function

    ''' <summary>
    ''' Evaluates the inverse tangent function
    ''' </summary>
    ''' <returns>Inverse tangent</returns>
    Public Function ATan() As GH_Complex
      ' IZ is i·z = -y + ix, and atan z = (i/2)(ln(1 - iz) - ln(1 + iz)). At z = ±i one logarithm
      ' receives zero, where Math.Log returns negative infinity instead of throwing.
      Dim IZ As New GH_Complex(-m_imag, m_real)
      Return New GH_Complex(0, 0.5) * ((1 - IZ).ELogarithm - (1 + IZ).ELogarithm)
    End Function

    ''' <summary>
    ''' Evaluates the cotangent function
    ''' </summary>
    ''' <returns>Cotangent</returns>
    Public Function CoTan() As GH_Complex
      ' cos z times the conjugate of sin z, over |sin z|².
      If (Me.IsReal) Then Return New GH_Complex(1 / Math.Tan(m_real), 0)
      Dim n As Double = Math.Sin(m_real)
      Dim m As Double = Math.Sinh(m_imag)
      Dim common As Double = n * n + m * m
      Return New GH_Complex(n * Math.Cos(m_real) / common, -m * Math.Cosh(ImaginaryComponent) / common)
    End Function

    ''' <summary>
    ''' Evaluates the natural exponential function
    ''' </summary>
    ''' <returns>Exponential</returns>
    Public Function Exponential() As GH_Complex
      ' e^x (cos y + i sin y). Math.Exp overflows to infinity for x above about 709.78.
      Dim common As Double = Math.Exp(m_real)
      If (Me.IsReal) Then Return New GH_Complex(common)
      Return New GH_Complex(common * Math.Cos(m_imag), common * Math.Sin(m_imag))
    End Function

    ''' <summary>
    ''' Evaluates the natural logarithm
    ''' </summary>
    ''' <returns>Natural logarithm</returns>
    Public Function ELogarithm() As GH_Complex
      ' Non-negative reals use Math.Log directly, so zero gives a real part of negative infinity.
      ' Otherwise 0.5·ln|z|² avoids a square root and Argument supplies the angle: ln(-e) = 1 +
      ' πi.
      If (Me.IsRealNonNegative) Then Return New GH_Complex(Math.Log(m_real))
      Return New GH_Complex(0.5 * Math.Log(Me.ModulusSquared), Me.Argument)
    End Function

    ''' <summary>
    ''' Evaluates the power self*_exponent
    ''' </summary>
    ''' <param name="exponent">Exponent</param>
    ''' <returns>self to the power exponent</returns>
    Public Function Power(ByVal exponent As GH_Complex) As GH_Complex
      ' A zero base is settled by the exponent alone. 0^0 gives 1, a positive real part gives 0, a
      ' negative real part gives infinity, and a zero real part with a nonzero imaginary part
      ' gives NaN in both components.
      If Me.IsZero Then
        If (exponent.IsZero) Then Return New GH_Complex(1) 'undefined or 1?
        If (exponent.RealComponent > 0) Then Return New GH_Complex(0)
        If (exponent.RealComponent < 0) Then
          If (exponent.ImaginaryComponent = 0) Then Return New GH_Complex(Double.PositiveInfinity, 0)
          Return New GH_Complex(Double.PositiveInfinity, Double.PositiveInfinity)
        End If
        Return New GH_Complex(Double.NaN, Double.NaN)
      End If
      ' Principal value exp(w ln z). Rounding shows here: (-1)^0.5 comes out as about 6.1e-17 +
      ' 1i, not exactly i.
      Return (exponent * Me.ELogarithm).Exponential
    End Function

    ''' <summary>
    ''' Evaluates the root self^(1/rootexponent)
    ''' </summary>
    ''' <param name="rootexponent">Root exponent</param>
    ''' <returns>Root</returns>
    Public Function Root(ByVal rootexponent As GH_Complex) As GH_Complex
      ' A zero root exponent becomes the Infinity value through the division operator before Power
      ' sees it.
      Return Me.Power(1 / rootexponent)
    End Function

    ''' <summary>
    ''' Evaluates the square function.
    ''' </summary>
    ''' <returns></returns>
    Public Function Square() As GH_Complex
      If (Me.IsReal) Then Return New GH_Complex(m_real * m_real)
      Return New GH_Complex(m_real * m_real - m_imag * m_imag, 2 * m_real * m_imag)
    End Function

    ''' <summary>
    ''' Evaluates the principal square root function.
    ''' </summary>
    ''' <returns></returns>
    Public Function SquareRoot() As GH_Complex
      ' Half-angle form, with r the modulus: the parts are sqrt((r + x)/2) and sqrt((r - x)/2),
      ' and the imaginary sign follows y. Example: -4 gives r = 4 and 0 + 2i, up to rounding.
      If (Me.IsRealNonNegative) Then Return New GH_Complex(Math.Sqrt(m_real))
      Dim radius As Double = Me.Modulus
      ' The negative real axis, including an imaginary part of negative zero, takes the upper
      ' branch. Square roots of negative reals therefore have a positive imaginary part.
      If ((m_imag > 0) OrElse (m_imag = 0 AndAlso m_real < 0)) Then Return New GH_Complex(Math.Sqrt(0.5) * Math.Sqrt(radius + m_real), Math.Sqrt(0.5) * Math.Sqrt(radius - m_real))
      Return New GH_Complex(Math.Sqrt(0.5) * Math.Sqrt(radius + m_real), -Math.Sqrt(0.5) * Math.Sqrt(radius - m_real))
    End Function

    ''' <summary>
    ''' Determines whether the complex number is zero.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsZero() As Boolean
      Get
        ' This is an exact comparison with no tolerance. Negative zero counts as zero, and a tiny
        ' nonzero value does not.
        Return m_real = 0 AndAlso m_imag = 0
      End Get
    End Property

    ''' <summary>
    ''' Determines whether the complex number has vanishing imaginary component, thus is real.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsReal() As Boolean
      Get
        ' Same exact rule; a NaN imaginary part makes this False.
        Return m_imag = 0
      End Get
    End Property

    ''' <summary>
    ''' Determines whether the complex number has real, non-negative value.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsRealNonNegative() As Boolean
      Get
        Return m_imag = 0 AndAlso m_real >= 0
      End Get
    End Property

    ''' <summary>
    ''' Connects to the argument function. Tried to be smart about singularities of zero and the real negative axis.
    ''' </summary>
    ''' <returns></returns>
    Public Property Argument() As Double
      Get
        ' Forcing π keeps the negative real axis at +π whatever the sign of a zero imaginary part.
        ' The range is (-π, π], and zero maps to 0.
        If (Me.IsReal AndAlso m_real < 0) Then Return Math.PI
        If (Me.IsRealNonNegative) Then Return 0
        Return Math.Atan2(m_imag, m_real)
      End Get
      Set(ByVal value As Double)
        ' Keeps the modulus and replaces the angle: (3, 4) set to 0 becomes (5, 0). A zero number
        ' stays zero whatever angle is set.
        Dim radius As Double = Me.Modulus
        m_real = Math.Cos(value) * radius
        m_imag = Math.Sin(value) * radius
      End Set
    End Property

    ''' <summary>
    ''' Accesses the real component
    ''' </summary>
    Public Property RealComponent() As Double
      Get
        Return m_real
      End Get
      Set(ByVal value As Double)
        m_real = value
      End Set
    End Property

    ''' <summary>
    ''' Accesses the imaginary component
    ''' </summary>
    Public Property ImaginaryComponent() As Double
      Get
        Return m_imag
      End Get
      Set(ByVal value As Double)
        m_imag = value
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Infinite parts still count as valid; only NaN does not.
        If Double.IsNaN(m_real) Then Return False
        If Double.IsNaN(m_imag) Then Return False
        Return True
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatComplexNumber(m_real, m_imag)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A complex number consisting of a real and an imaginary part."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Complex"
      End Get
    End Property

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim num As Double
      Dim str As String = Nothing

      ' Text is tried first, but only a parse result of complex type is used. Anything else falls
      ' through to the vector and number conversions below.
      If GH_Convert.ToString_Primary(source, str) Then
        str = GH_ExpressionSyntaxWriter.RewriteAll(str)
        Dim parser As New GH_ExpressionParser
        Dim parsed As IGH_ParserVariant = parser.Evaluate(str)

        If (parsed IsNot Nothing) Then
          If (parsed.VariantType = GH_VariantType.Complex) Then
            Dim c As VAR_Complex = parsed
            Me.m_real = c.m_real
            Me.m_imag = c.m_imag
            Return True
          End If
        End If
      End If

      ' A vector supplies x as the real part and y as the imaginary part; z is dropped.
      Dim vec As IOn3dVector = GH_Convert.ToOn3dVector(source, GH_Conversion.Both)

      If (vec IsNot Nothing) Then
        Me.m_real = vec.x
        Me.m_imag = vec.y
        Return True
      End If

      If GH_Convert.ToDouble(source, num, GH_Conversion.Both) Then
        Me.m_real = num
        Me.m_imag = 0
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Checks run in order and the first match wins. An Object target gets the real part as a
      ' Double, and the imaginary part is dropped.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
        target = DirectCast(CObj(Me.m_real), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_GH_number) Then
        target = DirectCast(CObj(New GH_Number(Me.m_real)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_int32) Then
        ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. It throws
        ' OverflowException outside the Int32 range.
        target = DirectCast(CObj(CInt(Me.m_real)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_GH_integer) Then
        target = DirectCast(CObj(New GH_Integer(CInt(Me.m_real))), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_on_vector) Then
        ' Real maps to x and imaginary to y, with z = 0.
        target = DirectCast(CObj(New On3dVector(Me.m_real, Me.m_imag, 0)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_GH_vector) Then
        target = DirectCast(CObj(New GH_Vector(Me.m_real, Me.m_imag, 0)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_on_point) Then
        target = DirectCast(CObj(New On3dPoint(Me.m_real, Me.m_imag, 0)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_GH_point) Then
        target = DirectCast(CObj(New GH_Point(Me.m_real, Me.m_imag, 0)), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_single) Then
        target = DirectCast(CObj(CSng(Me.m_real)), T)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Serialization mechanism
    ''' </summary>
    ''' <param name="writer">Archive to write to</param>
    ''' <returns>true on success</returns>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Keys "real" and "imaginary" must match those in Read.
      writer.SetDouble("real", m_real)
      writer.SetDouble("imaginary", m_imag)
      Return (True)
    End Function

    ''' <summary>
    ''' Deserialization mechanism
    ''' </summary>
    ''' <param name="reader">Archive to read from</param>
    ''' <returns>true on success</returns>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_real = reader.GetDouble("real")
      m_imag = reader.GetDouble("imaginary")
      Return (True)
    End Function

    ''' <summary>
    ''' Compares this complex number to another one, real component first.
    ''' </summary>
    ''' <param name="other">The object to be compared to this object.</param>
    ''' <returns>0 (zero) if both objects are equal.
    ''' -1 (negative one) if this object is less than <paramref name="other"/>.
    ''' +1 (positive one) if this object is more than <paramref name="other"/>.</returns>
    Public Function CompareTo(ByVal other As GH_Complex) As Integer
      ' Orders by real part, then by imaginary part: (1, 5) is greater than (1, 0) but less than
      ' (2, 0). A NaN real part never tests equal, and Double.CompareTo sorts NaN lowest.
      If (m_real = other.m_real) Then Return m_imag.CompareTo(other.m_imag)
      Return m_real.CompareTo(other.m_real)
    End Function

    '========================================================================================

    Public Class GH_ComplexNumberProxy
      Inherits GH_GooProxy(Of GH_Complex)

      Public Sub New(ByVal Value As GH_Complex)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        [in] = GH_ExpressionSyntaxWriter.RewriteAll([in])
        Dim parser As New GH_ExpressionParser

        Try
          Dim parsed As IGH_ParserVariant = parser.Evaluate([in])

          ' Unlike the number proxy, a failed parse returns False and leaves the owner's value
          ' unchanged.
          If (parsed Is Nothing) Then Return False
          If (parsed.VariantType = GH_VariantType.Null) Then Return False

          If (parsed.VariantType = GH_VariantType.Complex) Then
            Dim c As VAR_Complex = parsed
            m_owner.RealComponent = c.RealComponent
            m_owner.ImaginaryComponent = c.ImaginaryComponent
            Return True
          End If

          ' Numeric results become real, with the imaginary part cleared.
          If (parsed.IsNumeric) Then
            m_owner.RealComponent = parsed.VariantToDouble
            m_owner.ImaginaryComponent = 0
            Return True
          End If

          Return False
        Catch ex As Exception
          Return False
        End Try
      End Function

      Public Overrides Function ToString() As String
        ' Doubled braces escape to literal braces, so 1.5 and -2 print as {1.5, -2}.
        Return String.Format("{{{0}, {1}}}", m_owner.RealComponent, m_owner.ImaginaryComponent)
      End Function

      <System.ComponentModel.Description("The real component of the complex number"), _
       System.ComponentModel.DisplayName("Real"), System.ComponentModel.Category("Components")> _
      Public Property Real() As String
        Get
          If Double.IsNaN(m_owner.RealComponent) Then Return "NaN"
          Dim number As Double = (m_owner.m_real)
          ' Rounding to 12 decimals before "R" hides binary noise in the display.
          number = Math.Round(number, 12)
          Return String.Format("{0:R}", number)
        End Get
        Set(ByVal value As String)
          Dim r As Double

          If GH_Convert.ToDouble(value, r, GH_Conversion.Both) Then
            m_owner.RealComponent = r
          Else
            ' Text that does not convert stores NaN, which makes the owner invalid.
            m_owner.RealComponent = Double.NaN
          End If
        End Set
      End Property

      <System.ComponentModel.Description("The imaginary component of the complex number"), _
       System.ComponentModel.DisplayName("Imaginary"), System.ComponentModel.Category("Components")> _
      Public Property Imaginary() As String
        Get
          If Double.IsNaN(m_owner.ImaginaryComponent) Then Return "NaN"
          Dim number As Double = (m_owner.m_imag)
          number = Math.Round(number, 12)
          Return String.Format("{0:R}", number)
        End Get
        Set(ByVal value As String)
          Dim r As Double

          If GH_Convert.ToDouble(value, r, GH_Conversion.Both) Then
            m_owner.ImaginaryComponent = r
          Else
            m_owner.ImaginaryComponent = Double.NaN
          End If
        End Set
      End Property
    End Class
  End Class
End Namespace
