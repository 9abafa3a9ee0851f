' Wraps a Double as Grasshopper goo so a number can flow through parameters, be cast to and from
' other data, be compared and hashed by the quick-cast machinery, and be stored and shown in the
' editor. Every member reads the single inherited m_value, and CastFrom, Read and the proxy's
' FromString write it. QC_Hash and QC_CompareTo share a 1e-9 tolerance so near-equal numbers group
' together, while CompareTo orders exactly. The nested proxy formats the value in several ways for
' the property UI and writes NaN back when typed text cannot be parsed.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Types
  Public Class GH_Number
    Inherits GH_Goo(Of Double)
    Implements IGH_QuickCast
    Implements IComparable(Of GH_Number)

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(number As Double)
      MyBase.New(number)
    End Sub

    ''' <summary>
    ''' other must not be Nothing; only its value is copied, so the two instances stay independent
    ''' afterwards.
    ''' </summary>
    Public Sub New(other As GH_Number)
      MyBase.New(other.Value)
    End Sub

#End Region

#Region "Properties"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateNumber()
    End Function

    Public Function DuplicateNumber() As GH_Number
      Return New GH_Number(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' RhinoMath.IsValidDouble rejects values such as NaN and the infinities, so such numbers
        ' are stored but report themselves invalid.
        Return Rhino.RhinoMath.IsValidDouble(m_value)
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatDoubleValidity(m_value, "Number")
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDouble(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A double-precision, floating point number"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Number"
      End Get
    End Property

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' GH_Conversion.Both lets GH_Convert try its looser secondary conversions as well as direct
      ' ones, writing straight into m_value; the Boolean result tells the caller whether it
      ' succeeded.
      Return GH_Convert.ToDouble(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Passes when T is Double or a type a Double can be assigned to, such as Object or
      ' IComparable; T = Integer fails because Integer is not assignable from Double.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
        ' Boxing into an Object first lets CType unbox to the generic T, which a direct conversion
        ' from Double to an unconstrained type parameter would not allow.
        Dim ptr As Object = m_value
        target = CType(ptr, T)
        Return True
      End If
      Return False
    End Function

#End Region

#Region "QuickCast Methods"

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.num
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to 9 decimals makes values that differ only by floating-point noise hash alike,
      ' in step with the tolerance of QC_CompareTo: 0.1 + 0.2 (0.30000000000000004) and 0.3 both
      ' round to 0.3.
      Dim rnd As Double = System.Math.Round(m_value, 9)
      Return rnd.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' Booleans and integers are measured through their integer form and numbers directly; for
      ' text the distance is left to the text value, comparing it against this number formatted as
      ' a string.
      Select Case other.QC_Type

        Case GH_QuickCastType.bool
        Return Math.Abs(other.QC_Int() - m_value)

        Case GH_QuickCastType.int
        Return Math.Abs(other.QC_Int() - m_value)

        Case GH_QuickCastType.num
        Return Math.Abs(other.QC_Num() - m_value)

        Case GH_QuickCastType.text
        Return other.QC_Distance(New GH_String(GH_Format.FormatDouble(m_value)))

      End Select
      ' Any other quick-cast kind has no defined distance to a number and ends here.
      Throw New InvalidOperationException("GH_Number.QC_Distance cannot be called with a parameter of type " & other.[GetType]().FullName)
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Any nonzero value, including NaN, gives True.
      Return (m_value <> 0)
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return New Complex(m_value)
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' AwayFromZero sends 2.5 to 3 and -2.5 to -3 instead of to the even neighbour;
      ' Convert.ToInt32 throws OverflowException for results outside the Int32 range.
      Return Convert.ToInt32(Math.Round(m_value, System.MidpointRounding.AwayFromZero))
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return m_value
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatDouble(m_value)
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Point3d")
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' Clamps to 0..1 and scales to a grey level: 0.5 gives 127.5, which Convert.ToInt32 rounds
      ' to the even 128; -3 gives 0 and 7 gives 255.
      Dim num As Integer = Convert.ToInt32(Math.Min(Math.Max(m_value, 0.0), 1.0) * 255.0)
      Return System.Drawing.Color.FromArgb(num, num, num)
    End Function

    <ComponentModel.Browsable(False)>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast kinds are ordered by their kind so a mixed list sorts into
      ' groups; only same-kind values reach the numeric comparison.
      If QC_Type <> other.QC_Type Then
        Return QC_Type.CompareTo(other.QC_Type)
      End If

      Dim dbl As Double = other.QC_Num()
      ' Differences under 1e-9 count as equal, so 1.0 and 1.0000000001 compare as 0; larger
      ' differences fall back to exact Double ordering.
      If Math.Abs(dbl - m_value) < 0.000000001 Then Return 0
      Return m_value.CompareTo(dbl)
    End Function

    Public Function CompareTo(ByVal other As GH_Number) As Integer Implements IComparable(Of GH_Number).CompareTo
      ' Exact ordering with no quick-cast tolerance; other must not be Nothing.
      Return m_value.CompareTo(other.m_value)
    End Function

#End Region

#Region "I/O"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The "number" key must match the one Read looks up.
      writer.SetDouble("number", m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' Reads back the key written by Write, replacing the current value.
      m_value = reader.GetDouble("number")
      Return True
    End Function

#End Region

#Region "Proxy"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Editor-facing proxy that lets the property UI show the number in several formats and change
    ''' it by typing text.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Number)

      Public Sub New(Value As GH_Number)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim ptr As Double
        ' On failure the value is set to NaN rather than kept, so a rejected edit leaves a number
        ' that IsValid reports as invalid.
        If GH_Convert.ToDouble([in], ptr, GH_Conversion.Both) Then
          Owner.Value = ptr
          Return True
        End If
        Owner.Value = Double.NaN
        Return False
      End Function

      Public Overrides Function ToString() As String
        If Double.IsPositiveInfinity(Owner.Value) Then
          Return String.Format("{0}", Double.PositiveInfinity)
        ElseIf Double.IsNegativeInfinity(Owner.Value) Then
          Return String.Format("{0}", Double.NegativeInfinity)
        ElseIf Double.IsNaN(Owner.Value) Then
          Return String.Format("{0}", Double.NaN)
        ElseIf Owner.Value = Double.Epsilon Then
          Return "Epsilon"
        ElseIf Owner.Value = Math.PI Then
          Return "Pi"
        ElseIf Owner.Value = Math.E Then
          Return "e"
        End If
        Return Owner.ToString()
      End Function

      ' Property Formatting
      <ComponentModel.DisplayName("Scientific notation")>
      <ComponentModel.Description("The scientific numeric format of the value")>
      <ComponentModel.Category("Format")>
      Public ReadOnly Property FormatScientific() As String
        Get
          If Double.IsPositiveInfinity(Owner.Value) Then
            Return "Positive Infinity"
          ElseIf Double.IsNegativeInfinity(Owner.Value) Then
            Return "Negative Infinity"
          ElseIf Not Rhino.RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          End If
          ' The E format gives six decimals and a three-digit exponent, so 1234.5 shows as
          ' 1.234500E+003.
          Return String.Format("{0:E}", Owner.Value)
        End Get
      End Property

      <ComponentModel.Category("Format")>
      <ComponentModel.Description("The sign of the number")>
      Public ReadOnly Property Sign As String
        Get
          If Not Rhino.RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          ElseIf Owner.Value = 0.0 Then
            Return "no sign"
          ElseIf Owner.Value > 0.0 Then
            Return "positive"
          ElseIf Owner.Value < 0.0 Then
            Return "negative"
          End If
          Return "unspecified"
        End Get
      End Property

      <ComponentModel.DisplayName("Number")>
      <ComponentModel.Description("Number")>
      <ComponentModel.Category("Format")>
      Public ReadOnly Property Number() As String
        Get
          If Not Rhino.RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          End If
          Dim num As Double = Owner.Value
          ' Rounding to 12 decimals before the round-trip R format drops noise that R would
          ' otherwise print: 0.1 + 0.2 displays as 0.3 instead of 0.30000000000000004.
          num = Math.Round(num, 12)
          Return String.Format("{0:R}", num)
        End Get
      End Property

    End Class


#End Region
  End Class
End Namespace
