' Wraps a Complex value as Grasshopper data, with validity, text formatting, casting, quick casts,
' archiving and an editable proxy. Numeric and integer quick casts keep only the real part, the
' Boolean quick cast treats any nonzero value as True, and point, vector, colour and interval
' quick casts throw. Values sort by real part first, then by imaginary part. The proxy parses
' whole strings through GH_Convert and edits each component as round-trip text, writing every
' change back through the owner's Value.
Imports System
Imports System.ComponentModel

Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Types
  Public Class GH_ComplexNumber
    Inherits GH_Goo(Of Complex)
    Implements IGH_QuickCast

#Region "Constructors"

    Public Sub New()
    End Sub
    Public Sub New(ByVal number As Complex)
      m_value = number
    End Sub
    Public Sub New(ByVal other As GH_ComplexNumber)
      ' Takes the other instance's stored value directly, so other must not be Nothing.
      m_value = other.m_value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateComplex()
    End Function

    Public Function DuplicateComplex() As GH_ComplexNumber
      ' Builds the copy from the current value through the Complex constructor.
      Return New GH_ComplexNumber(m_value)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Validity is decided entirely by Complex.IsValid.
        Return (m_value.IsValid)
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatComplexNumber(m_value)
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

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Converts into a local first and assigns Value only on success, so a failed cast leaves the
      ' current value untouched.
      Dim c As New Complex

      If (GH_Convert.ToComplex(source, c, GH_Conversion.Both)) Then
        Value = c : Return True
      End If
      Return False

    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' True for T = Complex or any type it is assignable to, such as Object; boxing lets
      ' DirectCast return the value as T.
      If (GetType(T).IsAssignableFrom(GetType(Complex))) Then
        Dim objectValue As Object = m_value
        target = DirectCast(objectValue, T)
        Return True
      End If
      Return False
    End Function

#End Region

#Region "Quick Cast"

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.complex
      End Get
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Any value that is not zero, including one with only an imaginary part, gives True.
      Return (Not m_value.IsZero)
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return m_value
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' The imaginary part is ignored; Convert.ToInt32 rounds half to even (2.5 gives 2, 3.5 gives
      ' 4) and throws OverflowException for NaN or out-of-range reals.
      Return Convert.ToInt32(m_value.Real)
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      ' The imaginary part is dropped, e.g. 3 + 4i gives 3.
      Return m_value.Real
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatComplexNumber(m_value)
    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      ' A complex value has no geometric reading here, so this always throws.
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      Dim thisN As Complex = m_value
      ' other must provide QC_Complex; types that throw there pass the exception on to the caller.
      Dim thatN As Complex = other.QC_Complex()

      ' Real parts decide the order unless they are equal, e.g. (1, 5) vs (1, 2) returns 1 and (0,
      ' 9) vs (1, 0) returns -1; two NaN reals fail this test, and Double.CompareTo then treats
      ' them as equal, so the result is 0 and the imaginary parts are not compared.
      If (thisN.Real = thatN.Real) Then
        Return thisN.Imaginary.CompareTo(thatN.Imaginary)
      End If
      Return thisN.Real.CompareTo(thatN.Real)
    End Function

#End Region

#Region "IO"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The "real" and "imaginary" keys must match those Read uses.
      writer.SetDouble("real", m_value.Real)
      writer.SetDouble("imaginary", m_value.Imaginary)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Both components are assigned on the stored field; Read always reports success.
      m_value.Real = reader.GetDouble("real")
      m_value.Imaginary = reader.GetDouble("imaginary")
      Return True
    End Function

#End Region

#Region "UI elements"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_ComplexNumber)

      Public Sub New(ByVal Value As GH_ComplexNumber)
        MyBase.New(Value)
      End Sub
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Parsing writes into the owner directly and returns whether it succeeded.
        Return GH_Convert.ToGHComplexNumber_Secondary([in], m_owner)
      End Function
      Public Overrides Function ToString() As String
        Return GH_Format.FormatComplexNumber(m_owner)
      End Function

      <System.ComponentModel.DisplayName("Real"), _
      System.ComponentModel.Description("The real component of the complex number"), _
      System.ComponentModel.Category("Components")> _
      Public Property Real() As String
        Get
          Dim num As Double
          ' NaN is checked first and shown as the literal text "NaN".
          If (Double.IsNaN(m_owner.Value.Real)) Then Return "NaN"
          num = m_owner.Value.Real
          ' Rounding to 12 decimals before round-trip formatting hides binary noise, e.g. 0.1 +
          ' 0.2 shows as "0.3".
          num = Math.Round(num, 12)
          Return String.Format("{0:R}", num)
        End Get
        Set(ByVal value As String)
          ' A local copy is edited and then assigned back, so the change goes through the owner's
          ' Value.
          Dim c As Complex = m_owner.Value
          Dim dbl As Double
          ' Text that cannot be parsed sets this component to NaN instead of rejecting the edit.
          If GH_Convert.ToDouble(value, dbl, GH_Conversion.Both) Then c.Real = dbl Else c.Real = Double.NaN
          m_owner.Value = c
        End Set
      End Property
      <System.ComponentModel.DisplayName("Imaginary"), _
      System.ComponentModel.Description("The imaginary component of the complex number"), _
      System.ComponentModel.Category("Components")> _
      Public Property Imaginary() As String
        Get
          Dim num As Double
          ' NaN is shown as "NaN", and other values get the same rounding and formatting as Real.
          If (Double.IsNaN(m_owner.Value.Imaginary)) Then Return "NaN"
          num = m_owner.Value.Imaginary
          num = Math.Round(num, 12)
          Return String.Format("{0:R}", num)
        End Get
        Set(ByVal value As String)
          Dim c As Complex = m_owner.Value
          Dim dbl As Double
          ' Same rule as Real: unparsable text sets the imaginary part to NaN.
          If GH_Convert.ToDouble(value, dbl, GH_Conversion.Both) Then c.Imaginary = dbl Else c.Imaginary = Double.NaN
          m_owner.Value = c
        End Set
      End Property
    End Class

#End Region

  End Class
End Namespace
