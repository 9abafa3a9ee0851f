Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino.Geometry
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports System.Globalization
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents a complex number in Grasshopper
''' </summary>
Partial Public Class GH_ComplexNumber
  Inherits GH_Goo(Of Complex)
  Implements IGH_QuickCast

#Region "constructors"
  ''' <summary>
  ''' Default constructor
  ''' </summary>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Duplicating constructor
  ''' </summary>
  ''' <param name="cn"></param>
  Public Sub New(cn As GH_ComplexNumber)
    Me.CloneFrom(cn)
  End Sub
  ''' <summary>
  ''' Value constructor
  ''' </summary>
  ''' <param name="num"></param>
  Public Sub New(num As Complex)
    MyBase.New(num)
  End Sub
#End Region

#Region "properties"
  ''' <summary>
  ''' Gets the duplicate of this instance. The duplicate shares no memory references with the original.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    Return New GH_ComplexNumber(m_value)
  End Function
  ''' <summary>
  ''' Create a duplicate of the internal geometry in this holder, if any.
  ''' </summary>
  ''' <returns>A Complex Number if any exists, Nothing otherwise.</returns>
  Public Function DuplicateComplex() As GH_ComplexNumber
    Return CType(Duplicate(), GH_ComplexNumber)
  End Function
  ''' <summary>
  ''' Retrieves the current value carried by this object.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      ' Only NaN in either part is invalid; infinite parts still count as valid.
      Return Not (Double.IsNaN(m_value.Real) OrElse Double.IsNaN(m_value.Imaginary))
    End Get
  End Property
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      If Not IsValid Then Return "Numbers are undefined (NaN)"
      Return Nothing
    End Get
  End Property
  ''' <summary>
  ''' Returns a textual representation of the value carried by this container.
  ''' </summary>
  ''' <returns>The string that describes this instance.</returns>
  Public Overrides Function ToString() As String
    ' A negative imaginary part supplies its own minus sign, e.g. (1, 2) gives "1+2i" and (1, -2)
    ' gives "1-2i". Invariant culture keeps "." as the decimal separator.
    If (m_value.Imaginary >= 0) Then
      Return String.Format(CultureInfo.InvariantCulture, "{0}+{1}i", m_value.Real, m_value.Imaginary)
    End If
    Return String.Format(CultureInfo.InvariantCulture, "{0}{1}i", m_value.Real, m_value.Imaginary)
  End Function
  ''' <summary>
  ''' Gets a short but descriptive overview of what type of input should be associated with this data.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a complex number"
    End Get
  End Property
  ''' <summary>
  ''' Gets the full type name of this object instance. Typically this name is based on the class name.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Complex"
    End Get
  End Property
#End Region

#Region "input and caches"
  Public Overrides Function CastFrom(source As Object) As Boolean
    If (source Is Nothing) Then Return False

    ' Order matters: a primary numeric conversion wins first as a pure real. Then the expression
    ' parser is tried. Only after that does the looser conversion run.
    Dim real As Double = 0

    '--------------------------------------------------
    'Test for explicit casting
    '--------------------------------------------------
    If GH_Convert.ToDouble(source, real, Grasshopper.Kernel.GH_Conversion.Primary) Then
      m_value = New Complex(real, 0.0)
      Return True
    End If

    Dim parser As GH_ExpressionParser = GH_ExpressionParser.GetParser()
    ' Every source type reaches here through its ToString text once the primary conversion has
    ' failed.
    Dim code As String = GH_ExpressionParser.FilterExpression(source.ToString())
    If parser.TryParseComplex(code, True, m_value) Then
      Return True
    End If

    '--------------------------------------------------
    'Test for implicit casting
    '--------------------------------------------------
    If GH_Convert.ToDouble(source, real, Grasshopper.Kernel.GH_Conversion.Both) Then
      ' Reached only when parsing fails; the result is still a real value with imaginary part 0.
      m_value = New Complex(real, 0.0)
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Attempt to cast this object to the target type.
  ''' </summary>
  ''' <param name="target">The address of the target object.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
    'Cast to GH_ComplexNumber
    If (GetType(Q).IsAssignableFrom(GetType(GH_ComplexNumber))) Then
      ' Only GH_ComplexNumber or its base types are offered, and always as a new wrapper around
      ' the value.
      target = CType(CType(New GH_ComplexNumber(m_value), [Object]), Q)
      Return True
    End If
    Return False
  End Function
#End Region

#Region "serialisation"
  ''' <summary>
  ''' Serialization support method.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
    Dim ccomp As GH_Chunk = writer.CreateChunk("Complex")
    ' Read looks up the same "Complex" chunk and "Real"/"Imaginary" names, so they must change
    ' together.
    ccomp.SetDouble("Real", m_value.Real)
    ccomp.SetDouble("Imaginary", m_value.Imaginary)
    Return True
  End Function
  ''' <summary>
  ''' Deserialization support method.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
    Dim ccomp As GH_Chunk = reader.FindChunk("Complex")
    Dim real As Double = ccomp.GetDouble("Real")
    Dim imaginary As Double = ccomp.GetDouble("Imaginary")
    m_value = New Complex(real, imaginary)
    Return True
  End Function
#End Region

#Region "proxy"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_Proxy(Me)
  End Function

  Private Class GH_Proxy
    Inherits GH_GooProxy(Of GH_ComplexNumber)
    Public Sub New(item As GH_ComplexNumber)
      MyBase.New(item)
    End Sub

    Public Overrides ReadOnly Property IsParsable() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function FromString(input As String) As Boolean
      ' On success the proxy's item is replaced by a new wrapper rather than updated in place. On
      ' failure the old item is left untouched.
      Dim item As New GH_ComplexNumber()
      If GH_Convert.ToComplex_Secondary(input, item.Value) Then
        m_item = item
        Return True
      End If
      Return False
    End Function

    Public Overrides Function ToString() As String
      Return m_item.ToString()
    End Function

    <Category("Components"),
     Description("The real component of the complex number"),
     DisplayName("Real")>
    Public Property Real() As String
      Get
        Return GH_Convert.ToString_Secondary(m_item.Value.Real, GH_Conversion.Secondary)
      End Get
      Set(ByVal value As String)
        Dim val As Double
        ' Text that doesn't parse is ignored and the value stays unchanged. A valid number
        ' replaces only the real part.
        If GH_Convert.ToDouble_Secondary(value, val) Then
          m_item.Value = New Complex(val, m_item.Value.Imaginary)
        End If
      End Set
    End Property

    <Category("Components"),
     Description("The imaginary component of the complex number"),
     DisplayName("Imaginary")>
    Public Property Imaginary() As String
      Get
        Return GH_Convert.ToString_Secondary(m_item.Value.Imaginary, GH_Conversion.Secondary)
      End Get
      Set(ByVal value As String)
        Dim val As Double
        ' Text that doesn't parse is ignored. A valid number replaces only the imaginary part.
        If GH_Convert.ToDouble_Secondary(value, val) Then
          m_item.Value = New Complex(m_item.Value.Real, val)
        End If
      End Set
    End Property
  End Class
#End Region
End Class
End Namespace
