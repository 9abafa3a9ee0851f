' Holds a Complex value as a Grasshopper data item, providing validation, casting, QuickCast
' conversions and comparison, serialization and a property-grid proxy. CastFrom relies on
' GH_Convert.ToComplex and assigns only on success, while CastTo returns only the Complex itself.
' For QuickCast use, QC_Num and QC_Int take the real part, QC_Bool reports whether Complex.IsZero
' is false, and comparison and distance work in the complex plane. Write and Read keep the parts
' as two doubles keyed "real" and "imaginary". The proxy edits each part as text by writing a
' modified copy back through Owner.Value.
Imports Rhino.Geometry

Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Collections

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_ComplexNumber represents a complex number.
  ''' </summary>
  Public Class GH_ComplexNumber
    Inherits GH_Goo(Of Complex)
    Implements IGH_QuickCast

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of a complex number.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Creates a new instance of a complex number with a given value.
    ''' </summary>
    ''' <param name="number">Value to assign to the number.</param>
    Public Sub New(ByVal number As Complex)
      m_value = number
    End Sub
    ''' <summary>
    ''' Creates a shallow duplicate of another complex number.
    ''' </summary>
    ''' <param name="other">Other number.</param>
    Public Sub New(ByVal other As GH_ComplexNumber)
      ' Copies the structure by value; other must not be Nothing.
      m_value = other.m_value
    End Sub

#End Region

#Region "Standard Methods"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateComplex()
    End Function
    Public Function DuplicateComplex() As GH_ComplexNumber
      ' Builds the duplicate from the structure, so it shares no state with this item.
      Return New GH_ComplexNumber(m_value)
    End Function
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatComplexValidity(m_value, "Complex")
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatComplexNumber(m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A complex number consisting of a real and an imaginary part."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Complex"
      End Get
    End Property

    ''' <summary>
    ''' num is filled by GH_Convert. Assigning through Value only on success keeps the old number
    ''' when the source cannot be converted.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim num As Complex
      If GH_Convert.ToComplex(source, num, GH_Conversion.Both) Then
        Me.Value = num
        Return True
      End If

      Return False
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' T may be Complex or any base type of it, such as Object; the value is boxed into ptr
      ' before being assigned to target.
      If (GetType(T).IsAssignableFrom(GetType(Complex))) Then
        Dim ptr As Object = m_value
        target = ptr
        Return True
      End If

      Return False

    End Function

#End Region

#Region "IGH_QuickCast"

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.complex
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode
    End Function
    ''' <summary>
    ''' cVal holds the other item as a complex number: complex items as they are, and numeric and
    ''' integer items as their QC_Num value with a zero imaginary part. Any other type throws before
    ''' the distance is computed. The result is the Euclidean distance in the complex plane; for
    ''' example, 1+1i against the number 4 gives sqrt(9 + 1) ≈ 3.162.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance

      Dim cVal As Complex
      Select Case other.QC_Type

        Case GH_QuickCastType.complex : cVal = other.QC_Complex
        Case GH_QuickCastType.num : cVal = New Complex(other.QC_Num)
        Case GH_QuickCastType.int : cVal = New Complex(other.QC_Num)
        Case Else : Throw New InvalidOperationException("GH_Complex.QC_Distance cannot be called with a parameter of type " & other.GetType.FullName)

      End Select

      Dim dr = (cVal.Real - m_value.Real)
      Dim di = (cVal.Imaginary - m_value.Imaginary)

      Return Math.Sqrt(dr * dr + di * di)
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return Not m_value.IsZero
    End Function
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return m_value
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Convert.ToInt32 rounds the real part to the nearest even integer on a tie, so 2.5 gives 2
      ' and 3.5 gives 4. NaN, or a real part outside the Int32 range, throws OverflowException.
      Return Convert.ToInt32(m_value.Real)
    End Function
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return m_value.Real
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatComplexNumber(m_value)
    End Function
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Function QC_Col() As Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Items of different QuickCast types are ordered by their QC_Type values. Complex numbers are
    ''' compared by real part, and the imaginary parts decide only on a tie, so 2-5i sorts before
    ''' 2+1i.
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      Else
        Dim cVal As Complex = other.QC_Complex
        If m_value.Real = cVal.Real Then
          Return m_value.Imaginary.CompareTo(cVal.Imaginary)
        Else
          Return m_value.Real.CompareTo(cVal.Real)
        End If
      End If
    End Function

#End Region

#Region "IO"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("real", m_value.Real)
      writer.SetDouble("imaginary", m_value.Imaginary)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Assigning members of the m_value field writes directly into the stored structure, using
      ' the same keys that Write produced.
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

      Public Sub New(ByVal Value As GH_ComplexNumber)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' Parsing and assignment are both delegated to GH_Convert, which is given the owning item to
      ''' update.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return GH_Convert.ToGHComplexNumber_Secondary([in], Owner)
      End Function
      Public Overrides Function ToString() As String
        Return GH_Format.FormatComplexNumber(Owner)
      End Function

#Region "Properties"

      <System.ComponentModel.Category("Components"),
      System.ComponentModel.DisplayName("Real"),
      System.ComponentModel.Description("The real component of the complex number")> _
      Public Property Real() As String
        Get
          ' NaN is shown as the literal text "NaN" rather than formatted.
          If (System.Double.IsNaN(Owner.Value.Real)) Then Return "NaN"


          Dim d As Double = Owner.Value.Real
          ' Rounding to 12 decimals before the round-trip "R" format hides binary noise: 0.1 +
          ' 0.2, stored as 0.30000000000000004, is shown as 0.3.
          d = Math.Round(d, 12)
          Return String.Format("{0:R}", d)
        End Get
        Set(ByVal value As String)
          ' Owner.Value yields a copy of the structure, so the copy is edited and then assigned
          ' back as a whole; otherwise the change would never reach the owner.
          Dim newComplex = Owner.Value

          Dim num As Double
          ' Unconvertible text stores NaN in the real part rather than rejecting the edit, and the
          ' imaginary part keeps its value.
          If GH_Convert.ToDouble(value, num, GH_Conversion.Both) Then newComplex.Real = num Else newComplex.Real = Double.NaN
          Owner.Value = newComplex
        End Set
      End Property

      <System.ComponentModel.Category("Components"),
      System.ComponentModel.DisplayName("Imaginary"),
      System.ComponentModel.Description("The imaginary component of the complex number")> _
      Public Property Imaginary() As String
        Get
          If (System.Double.IsNaN(Owner.Value.Imaginary)) Then Return "NaN"


          Dim d As Double = Owner.Value.Imaginary
          ' The imaginary part is displayed with the same 12-decimal rounding and round-trip
          ' format as Real.
          d = Math.Round(d, 12)
          Return String.Format("{0:R}", d)
        End Get
        Set(ByVal value As String)
          ' Same copy, edit and assign-back pattern as Real, with NaN stored for unreadable text.
          Dim newComplex = Owner.Value

          Dim num As Double
          If GH_Convert.ToDouble(value, num, GH_Conversion.Both) Then newComplex.Imaginary = num Else newComplex.Imaginary = Double.NaN
          Owner.Value = newComplex
        End Set
      End Property

#End Region

    End Class

  End Class
End Namespace
