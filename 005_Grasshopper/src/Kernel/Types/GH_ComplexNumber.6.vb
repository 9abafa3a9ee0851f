' Wraps a Complex value as a Grasshopper data item with validation, casting, QuickCast comparison,
' serialization and a property-grid proxy. Casting in delegates to GH_Convert.ToComplex and
' assigns through Value only on success, while casting out yields only the Complex itself.
' QuickCast treats the number as numeric: QC_Num and QC_Int use the real part, QC_Bool tests for
' zero, and distances are measured in the complex plane against complex, numeric or integer items.
' Write and Read store the two parts as separate doubles under "real" and "imaginary". The proxy
' exposes each part as text and writes a modified copy back through Owner.Value.
Imports System.ComponentModel
Imports System.Drawing

Imports Rhino.Geometry

Imports GH_IO.Serialization
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Types
  Public Class GH_ComplexNumber
    Inherits GH_Goo(Of Complex)
    Implements IGH_QuickCast

#Region "Constructors + Duplication"
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal number As Complex)
      MyBase.New()
      Me.m_value = number
    End Sub

    ''' <summary>
    ''' other must not be Nothing; the Complex structure is copied by value, so the two items share
    ''' no state.
    ''' </summary>
    Public Sub New(ByVal other As GH_ComplexNumber)
      MyBase.New()
      Me.m_value = other.m_value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateComplex()
    End Function

    Public Function DuplicateComplex() As GH_ComplexNumber
      ' Passes the structure rather than the item, so the duplicate is built through the value
      ' constructor.
      Return New GH_ComplexNumber(m_value)
    End Function
#End Region

#Region "Assessment"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatComplexValidity(m_value, "Complex")
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatComplexNumber(m_value)
    End Function
#End Region

#Region "Preview + Identity"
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
      ' value_ receives the converted number. Value is assigned only when conversion succeeds, so
      ' a failed cast leaves the current number untouched.
      Dim value_ As Complex = Nothing
      If GH_Convert.ToComplex(source, value_, GH_Conversion.Both) Then
        Value = value_
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' IsAssignableFrom admits Complex or any base type such as Object. Boxing to Object first
      ' allows the conversion to the unconstrained T.
      If GetType(T).IsAssignableFrom(GetType(Complex)) Then
        target = CType(CType(m_value, Object), T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "IGH_QuickCast casting"
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.complex
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function

    ''' <summary>
    ''' Numeric and integer items are promoted to a complex number with a zero imaginary part, and
    ''' the call recurses into the complex case, which returns the Euclidean distance in the complex
    ''' plane. For 3+4i against the integer 0, the recursion compares with 0+0i and gives sqrt(9 +
    ''' 16) = 5.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Select Case other.QC_Type
        Case GH_QuickCastType.num,
        GH_QuickCastType.int
          Return QC_Distance(New GH_ComplexNumber(New Complex(other.QC_Num())))
        Case GH_QuickCastType.complex
          Dim rr As Double = other.QC_Complex().Real - m_value.Real
          Dim ri As Double = other.QC_Complex().Imaginary - m_value.Imaginary
          Return Math.Sqrt(rr * rr + ri * ri)
        Case Else
          Throw New InvalidOperationException("GH_Complex.QC_Distance cannot be called with a parameter of type " + other.GetType().FullName)
      End Select
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return Not m_value.IsZero
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Only the real part is used, and ties round away from zero, so 2.5 gives 3 and -2.5 gives
      ' -3. Convert.ToInt32 throws OverflowException for NaN or for a real part outside the Int32
      ' range.
      Return Convert.ToInt32(Math.Round(m_value.Real, MidpointRounding.AwayFromZero))
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return m_value.Real
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatComplexNumber(m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Other QuickCast types are ordered by QC_Type. Two complex numbers are ordered by real part
    ''' first, and by imaginary part only when the real parts are equal, so 1+9i sorts before 2+0i
    ''' and 1+1i sorts before 1+2i.
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      Dim o As Complex = other.QC_Complex()
      If m_value.Real = o.Real Then
        Return m_value.Imaginary.CompareTo(o.Imaginary)
      Else
        Return m_value.Real.CompareTo(o.Real)
      End If
    End Function
#End Region

#Region "IO methods"
    ''' <summary>
    ''' Writes the two parts as independent doubles under the keys that Read expects.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetDouble("real", m_value.Real)
      writer.SetDouble("imaginary", m_value.Imaginary)
      Return True
    End Function

    ''' <summary>
    ''' m_value is a field, so assigning its Real and Imaginary members updates the stored structure
    ''' in place.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value.Real = reader.GetDouble("real")
      m_value.Imaginary = reader.GetDouble("imaginary")
      Return True
    End Function
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_ComplexNumber)

      Sub New(Val As GH_ComplexNumber)
        MyBase.New(Val)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' Parsing and assignment to the owner are both done by
      ''' GH_Convert.ToGHComplexNumber_Secondary, which receives the owning item itself.
      ''' </summary>
      Public Overrides Function FromString(in_ As String) As Boolean
        Return GH_Convert.ToGHComplexNumber_Secondary(in_, Owner)
      End Function

      Public Overrides Function ToString() As String
        Return GH_Format.FormatComplexNumber(Owner)
      End Function

      <Description("The real component of the complex number")>
      <Category("Components")>
      <DisplayName("Real")>
      Public Property Real() As String
        Get
          ' NaN is shown as the literal text "NaN"; other values use the "R" round-trip format, so
          ' the text parses back to the same double.
          If Double.IsNaN(Owner.Value.Real) Then Return "NaN"
          Dim x As Double = Owner.Value.Real
          Math.Round(x, 12)
          Return String.Format("{0:R}", x)
        End Get
        Set(ByVal value As String)
          ' Owner.Value returns a copy of the structure, so the copy is modified and then assigned
          ' back; changing a member of the property result directly would not reach the owner.
          Dim c As Complex = Owner.Value
          Dim v As Double
          ' Text that does not convert to a double stores NaN in this part instead of rejecting
          ' the edit, and the imaginary part is left unchanged.
          If GH_Convert.ToDouble(value, v, GH_Conversion.Both) Then
            c.Real = v
          Else
            c.Real = Double.NaN
          End If
          Owner.Value = c
        End Set
      End Property

      <Description("The imaginary component of the complex number")>
      <Category("Components")>
      <DisplayName("Imaginary")>
      Public Property Imaginary() As String
        Get
          If Double.IsNaN(Owner.Value.Imaginary) Then Return "NaN"
          Dim y As Double = Owner.Value.Imaginary
          Math.Round(y, 12)
          Return String.Format("{0:R}", y)
        End Get
        Set(ByVal value As String)
          ' Same copy, modify and assign-back pattern as Real; only the imaginary part changes,
          ' and unreadable text stores NaN.
          Dim c As Complex = Owner.Value
          Dim v As Double
          If GH_Convert.ToDouble(value, v, GH_Conversion.Both) Then
            c.Imaginary = v
          Else
            c.Imaginary = Double.NaN
          End If
          Owner.Value = c
        End Set
      End Property

    End Class

  End Class

End Namespace
