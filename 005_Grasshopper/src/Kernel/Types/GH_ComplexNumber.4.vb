' Wraps a Complex value as a Grasshopper goo type. Casting in goes through GH_Convert, and casting
' out succeeds only for targets that accept a Complex. The IGH_QuickCast members expose the value
' to quick comparisons and conversions. Integer and number casts use only the real part, while
' point, vector, colour and interval casts throw. Write and Read store the two parts under the
' keys "real" and "imaginary", which must stay identical in both. A private proxy lets the
' property grid show and edit each part as text, storing NaN for text it cannot parse.
Imports System
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Windows.Forms
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Types
    Public Class GH_ComplexNumber : Inherits GH_Goo(Of Complex) : Implements IGH_QuickCast
        #Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal number As Complex)
            MyBase.New()
            Me.m_value = number
        End Sub
        Public Sub New(ByVal other As GH_ComplexNumber)
            MyBase.New()
            Me.m_value = other.m_value
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            Return Me.DuplicateComplex()
        End Function
        Public Function DuplicateComplex() As GH_ComplexNumber
            ' Builds a new wrapper around the current value through the Complex constructor.
            Return New GH_ComplexNumber(Me.m_value)
        End Function
#End Region

#Region " Properties "
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' Validity is decided by the Complex value itself. IsValidWhyNot formats the
                ' explanation under the label "Complex".
                Return Me.m_value.IsValid
            End Get
        End Property
        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                Return GH_Format.FormatComplexValidity(Me.m_value, "Complex")
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return GH_Format.FormatComplexNumber(Me.m_value)
        End Function
#End Region

#Region " Type casting "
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
            Dim cValue As Complex
            ' If conversion fails, Value is left untouched and False is returned. On success the
            ' value is assigned through the Value property, not the field.
            If Not GH_Convert.ToComplex(source, cValue, GH_Conversion.Both) Then Return False
            Me.Value = cValue
            Return True
        End Function
        Public Overloads Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' Succeeds only when T can hold a Complex, such as Complex or Object. Boxing into an
            ' Object is what lets DirectCast reach the generic T. Any other target, numeric ones
            ' included, returns False with target unchanged.
            If GetType(T).IsAssignableFrom(GetType(Complex)) Then
                Dim ptr As Object = Me.m_value
                target = DirectCast(ptr, T)
                Return True
            End If
            Return False
        End Function
#End Region

#Region " IGH_QuickCast "
        Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
            Get
                Return GH_QuickCastType.complex
            End Get
        End Property

        Public Function QC_Hash() As Integer Implements Types.IGH_QuickCast.QC_Hash
            Return Me.m_value.GetHashCode
        End Function
        Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
            Dim a, b As Double
            Select Case other.QC_Type
                Case GH_QuickCastType.num, GH_QuickCastType.int
                    ' A plain number or integer is wrapped as Complex(QC_Num) and measured through
                    ' the complex branch below.
                    Return Me.QC_Distance(New GH_ComplexNumber(New Complex(other.QC_Num)))
                Case GH_QuickCastType.complex
                    Dim p As Complex = other.QC_Complex
                    a = p.Real - Me.m_value.Real
                    p = other.QC_Complex
                    b = p.Imaginary - Me.m_value.Imaginary
                    ' Euclidean distance in the complex plane. Example: this 4+5i against 1+1i
                    ' gives a = -3, b = -4, distance 5.
                    Return System.Math.Sqrt((a * a) + (b * b))
                ' Text, point, vector and every other type leave the Select and reach the
                ' exception below.
                Case GH_QuickCastType.text, GH_QuickCastType.pt, GH_QuickCastType.vec
                Case Else
            End Select
            Throw New InvalidOperationException("GH_Complex.QC_Distance cannot be called with a parameter of type " & other.GetType.FullName)
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Bool() As Boolean Implements Types.IGH_QuickCast.QC_Bool
            ' True for any value other than zero.
            Return Me.m_value.IsZero = False
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Complex() As Complex Implements Types.IGH_QuickCast.QC_Complex
            Return Me.m_value
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Int() As Integer Implements Types.IGH_QuickCast.QC_Int
            ' The imaginary part is discarded. Convert.ToInt32 rounds halves to even (2.5 gives 2,
            ' 3.5 gives 4) and throws OverflowException outside the Integer range.
            Return Convert.ToInt32(Me.m_value.Real)
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Num() As Double Implements Types.IGH_QuickCast.QC_Num
            ' Only the real part is returned; the imaginary part is dropped.
            Return Me.m_value.Real
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Text() As String Implements Types.IGH_QuickCast.QC_Text
            Return GH_Format.FormatComplexNumber(Me.m_value)
        End Function

        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Pt() As Rhino.Geometry.Point3d Implements Types.IGH_QuickCast.QC_Pt
            Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Point3d")
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements Types.IGH_QuickCast.QC_Vec
            Throw New InvalidCastException("GH_Complex cannot be cast to Rhino.Geometry.Vector3d")
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Col() As System.Drawing.Color Implements Types.IGH_QuickCast.QC_Col
            Throw New InvalidCastException("GH_Complex cannot be cast to System.Drawing.Color")
        End Function
        <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
        Public Function QC_Interval() As Rhino.Geometry.Interval Implements Types.IGH_QuickCast.QC_Interval
            Throw New InvalidCastException("GH_ComplexNumber cannot be cast to Rhino.Geometry.Interval")
        End Function

        Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements Grasshopper.Kernel.Types.IGH_QuickCast.QC_CompareTo
            ' Different quick-cast types are ordered by their enum value. Within the same type the
            ' real part decides, and the imaginary part breaks ties. Example: 1+5i sorts before
            ' 2+0i, and 1+2i before 1+3i.
            If Not (Me.QC_Type = other.QC_Type) Then Return CType(Me.QC_Type, [Enum]).CompareTo(other.QC_Type)
            Dim otherValue As Complex = other.QC_Complex
            If (Me.m_value.Real = otherValue.Real) Then
                Return Me.m_value.Imaginary.CompareTo(otherValue.Imaginary)
            End If
            Return Me.m_value.Real.CompareTo(otherValue.Real)
        End Function
#End Region

#Region " IO "
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' These key names must match the ones Read fetches.
            writer.SetDouble("real", Me.m_value.Real)
            writer.SetDouble("imaginary", Me.m_value.Imaginary)
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Both keys are read back under the names Write uses, and True is returned once both
            ' values are assigned.
            Me.m_value.Real = reader.GetDouble("real")
            Me.m_value.Imaginary = reader.GetDouble("imaginary")
            Return True
        End Function
#End Region

#Region " Proxy "
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Proxy(Me)
        End Function
        Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_ComplexNumber)
            Public Sub New(ByVal Value As GH_ComplexNumber)
                MyBase.New(Value)
            End Sub
            Public Overrides ReadOnly Property IsParsable() As Boolean
                Get
                    Return True
                End Get
            End Property
            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                ' Parsing is delegated to GH_Convert, which fills in the owning instance.
                Return GH_Convert.ToGHComplexNumber_Secondary([in], Me.Owner)
            End Function
            Public Overrides Function ToString() As String
                Return GH_Format.FormatComplexNumber(Me.Owner)
            End Function

            <Category("Components"), DisplayName("Real"), Description("The real component of the complex number")> _
            Public Property Real() As String
                Get
                    ' NaN is handled first so it prints as "NaN". Other values are rounded to 12
                    ' decimals, then printed round-trip, so 0.1 + 0.2 shows as "0.3" rather than
                    ' 0.30000000000000004.
                    If Double.IsNaN(Me.Owner.Value.Real) Then Return "NaN"
                    Dim d As Double = Me.Owner.Value.Real
                    d = System.Math.Round(d, 12)
                    Return String.Format("{0:R}", d)
                End Get
                Set(ByVal value As String)
                    ' Copies the current value, replaces only the real part, and assigns it back
                    ' through Value. Text that does not convert to a double stores NaN instead of
                    ' keeping the old part.
                    Dim num As Complex = Me.Owner.Value
                    Dim num2 As Double
                    If GH_Convert.ToDouble(value, num2, GH_Conversion.Both) Then
                        num.Real = num2
                    Else
                        num.Real = Double.NaN
                    End If
                    Me.Owner.Value = num
                End Set
            End Property
            <Category("Components"), DisplayName("Imaginary"), Description("The imaginary component of the complex number")> _
            Public Property Imaginary() As String
                Get
                    ' Same display rule as Real: NaN prints as "NaN", otherwise rounded to 12
                    ' decimals in round-trip format.
                    If Double.IsNaN(Me.Owner.Value.Imaginary) Then Return "NaN"
                    Dim d As Double = Me.Owner.Value.Imaginary
                    d = System.Math.Round(d, 12)
                    Return String.Format("{0:R}", d)
                End Get
                Set(ByVal value As String)
                    ' Same update rule as Real, but for the imaginary part: unconvertible text
                    ' stores NaN, and the real part is kept.
                    Dim num As Complex = Me.Owner.Value
                    Dim num2 As Double
                    If GH_Convert.ToDouble(value, num2, GH_Conversion.Both) Then
                        num.Imaginary = num2
                    Else
                        num.Imaginary = Double.NaN
                    End If
                    Me.Owner.Value = num
                End Set
            End Property
        End Class
#End Region

    End Class
End Namespace
