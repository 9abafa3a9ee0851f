' Wraps a Double as Grasshopper goo, valid unless the value is NaN. CastFrom widens Double,
' Integer, Long and SByte sources to Double. CastTo hands out either the raw Double or this same
' GH_Number instance. Quick casts present the number directly, as the X coordinate of a point or
' vector and as the real part of a complex value. Write and Read store the value under the key
' val. The nested proxy parses text into the value and shows read-only formatted views of it.
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Represents a numeric goo wrapper.
  ''' </summary>
  Public Class GH_Number
    Inherits GH_Goo(Of Double)
    Implements IGH_QuickCast

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Number"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Number"/> class.
    ''' </summary>
    Public Sub New(number As Double)
      Value = number
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Number"/> class.
    ''' </summary>
    Public Sub New(item As GH_Number)
      Value = item.Value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateNumber()
    End Function

    Public Function DuplicateNumber() As GH_Number
      Return New GH_Number(Value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Infinities pass this check; only NaN makes the number invalid.
        Return Double.IsNaN(Value) = False
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If IsValid Then Return String.Empty

        If Double.IsNaN(Value) Then Return "Value is not a number"
        Return "Unknown error in number"
      End Get
    End Property

    Public Overrides Function ToString() As String
      If IsValid Then Return Value.ToString()
      Return "Invalid Number"
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a numeric value"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Number"
      End Get
    End Property

    Public Overrides Function CastFrom(source As Object) As Boolean

      If source Is Nothing Then Return False

      If TypeOf source Is Double Then
        ' Each accepted type is tested in turn and widened to Double. Other numeric types such as
        ' Single, Short or Decimal fall through and return False.
        Value = DirectCast(source, Double)
        Return True
      End If

      If TypeOf source Is Integer Then
        Value = DirectCast(source, Integer)
        Return True
      End If

      If TypeOf source Is Long Then
        Value = DirectCast(source, Long)
        Return True
      End If

      If TypeOf source Is SByte Then
        Value = DirectCast(source, SByte)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If GetType(T).IsAssignableFrom(GetType(Double)) Then
        target = DirectCast(CType(Value, Object), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        ' Unlike the Double branch, this one returns this same instance rather than a duplicate,
        ' so the target and this goo share one object.
        target = DirectCast(CType(Me, Object), T)
        Return True
      End If

      Return False
    End Function

#Region "quickcast"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.type_num
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return (Value.GetHashCode())
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Return QuickCast.Distance(Me, other)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return False
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return New Complex(QC_Num, 0.0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' The conversion rounds half to even, so 2.5 gives 2 and 3.5 gives 4. Values outside the
      ' Integer range raise an OverflowException.
      Return CType(Value, Integer)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return Value
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return Value.ToString()
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      ' The number becomes the X coordinate, with Y and Z at 0, and QC_Vec does the same for a
      ' vector.
      Return New Point3d(Value, 0, 0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return New Vector3d(CDbl(Value), 0, 0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return Nothing
    End Function

    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      Return QuickCast.CompareTo(Me, other)
    End Function
#End Region

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key val must match the one Read looks up.
      writer.SetDouble("val", Value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' GetDouble is called without a Try form, so an archive without the val entry is not handled
      ' here.
      Value = reader.GetDouble("val")
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Number)

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim n As Double
        ' Both conversion modes are allowed when parsing, and text that fails leaves the current
        ' value unchanged and returns False.
        If GH_Convert.ToDouble([in], n, GH_Conversion.Both) Then
          m_value.Value = n
          Return True
        Else
          Return False
        End If
      End Function

      Public Overrides Function ToString() As String
        Return MyBase.ToString()
      End Function

      <Category("Format")>
      <DisplayName("Scientific notation")>
      <Description("The scientific numeric format of the value")>
      Public ReadOnly Property FormatScientific As String
        Get
          ' The e3 format keeps three decimals and a three-digit exponent, so 1234.5 shows as
          ' 1.235e+003.
          Return m_value.Value.ToString("e3")
        End Get
      End Property

      <Category("Format")>
      <Description("The sign of the number")>
      Public ReadOnly Property Sign As String
        Get
          ' The NaN check comes first because Math.Sign raises an ArithmeticException for NaN; NaN
          ' is shown through its own text instead.
          If Double.IsNaN(m_value.Value) Then Return m_value.Value.ToString()
          ' Together with Number this splits the value into sign and magnitude, so -4.2 shows Sign
          ' -1 and Number 4.2.
          Return (Math.Sign(m_value.Value)).ToString()
        End Get
      End Property

      <Category("Format")>
      <DisplayName("Number")>
      <Description("Number")>
      Public ReadOnly Property Number As String
        Get
          Return Math.Abs(m_value.Value).ToString()
        End Get
      End Property

      Public Sub New(item As GH_Number)
        MyBase.New(item)
      End Sub
    End Class
  End Class
End Namespace
