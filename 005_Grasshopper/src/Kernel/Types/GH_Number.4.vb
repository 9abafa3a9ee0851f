' Wraps a Double as a Grasshopper data item. Constructors and Duplicate copy the value, validity
' and text defer to RhinoMath and GH_Format, and CastFrom/CastTo move values in through GH_Convert
' or out through a boxed cast. The quick-cast members hash, compare and measure numbers against
' booleans, integers, other numbers and text with a 1e-9 tolerance, and throw for geometry they
' cannot produce. Write and Read share the key "number", and EmitProxy hands out a nested proxy
' that parses text into its owner and shows formatted views in a property grid.
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a floating point number.
  ''' </summary>
  Public Class GH_Number
    Inherits GH_Goo(Of Double)
    Implements IGH_QuickCast

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the GH_Number class.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Number class.
    ''' </summary>
    ''' <param name="number">Value to set.</param>
    Public Sub New(ByVal number As Double)
      MyBase.New(number)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GH_Number class from another GH_Number.
    ''' </summary>
    ''' <param name="other">Another GH_Number to copy constructor from.</param>
    Public Sub New(ByVal other As GH_Number)
      ' Only the wrapped Double is copied, and being a value type it leaves the new instance
      ' sharing nothing with other.
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      ' Both duplicate methods go through the copy constructor, so each returns a separate
      ' GH_Number with the same value.
      Return DuplicateNumber()
    End Function

    Public Function DuplicateNumber() As GH_Number
      Return New GH_Number(Me)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' RhinoMath.IsValidDouble rejects NaN, infinities and Rhino's unset value, so any of these
        ' makes the number invalid.
        Return RhinoMath.IsValidDouble(Me.m_value)
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatDoubleValidity(Me.m_value, "Number")
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDouble(Me.m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "一个双精度浮点数值"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "数值"
      End Get
    End Property

#End Region

#Region "Casting methods"
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' GH_Convert writes straight into m_value through its ByRef argument, using both primary and
      ' secondary conversions.
      Return GH_Convert.ToDouble(source, m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' The test asks whether a Double can be assigned to T, so it passes for Double and for wider
      ' targets such as Object or ValueType. Boxing into Object first is what lets DirectCast
      ' compile for a generic T. For example, T = Integer fails here and falls through to False.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_double)) Then
        'Although this looks like a mistake, it is not!
        'Just make sure you read it carefully!
        Dim objValue As Object = m_value
        target = DirectCast(objValue, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Quick Cast Interface"

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.num
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to 9 decimals before hashing ties hashes to the 1e-9 tolerance of QC_CompareTo
      ' for most values. For example, 0.1 + 0.2 and 0.3 both round to 0.3 and hash alike.
      Return (Math.Round(Me.m_value, 9)).GetHashCode
    End Function
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.bool
          ' Booleans and integers are both read through QC_Int, so the distance is measured from
          ' an integer. For example, int 3 against 2.5 gives 0.5.
          Return Math.Abs(other.QC_Int - Me.m_value)
        Case GH_QuickCastType.int
          Return Math.Abs(other.QC_Int - Me.m_value)
        Case GH_QuickCastType.num
          Return Math.Abs(other.QC_Num - Me.m_value)
        Case GH_QuickCastType.text
          ' The number is formatted as text and wrapped in a GH_String, so the string's own
          ' QC_Distance decides the measure.
          Return other.QC_Distance(New GH_String(GH_Format.FormatDouble(Me.m_value)))
        Case Else
          ' Any other quick-cast type, such as a point or colour, throws here instead of returning
          ' a distance.
          Throw New InvalidOperationException("GH_Number.QC_Distance不能被此类型参数调用" + "，类型为" + other.GetType.FullName)
      End Select
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Only an exact zero gives False. A value like 1e-12 gives True, and so does NaN, because
      ' NaN = 0 is false.
      Return Not Me.m_value = 0
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Complex() As Types.Complex Implements IGH_QuickCast.QC_Complex
      Dim z As New Types.Complex(Me.m_value)
      Return z
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Number不能转换为Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Convert.ToInt32 rounds half to even, so 2.5 gives 2 and 3.5 gives 4. NaN or a value
      ' outside the Int32 range throws OverflowException.
      Return Convert.ToInt32(Me.m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return Me.m_value
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatDouble(Me.m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Number不能转换为Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Number不能转换为Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' The value is clamped to [0, 1] and scaled to a grey level. For example, 0.5 gives 127.5,
      ' which rounds to 128; anything above 1 is white and anything below 0 is black.
      Dim nT As Integer = Convert.ToInt32(Math.Min(Math.Max(Me.m_value, 0.0), 1.0) * 255.0)
      Return System.Drawing.Color.FromArgb(nT, nT, nT)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Number不能转换为Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different types are ordered by their GH_QuickCastType enum value, never by
      ' magnitude.
      If (Me.QC_Type <> other.QC_Type) Then Return Me.QC_Type.CompareTo(other.QC_Type)

      Dim dblOther As Double = other.QC_Num()

      ' Differences under 1e-9 count as equal, so 1.0 and 1.0000000005 compare as 0.
      If (Math.Abs(dblOther - Me.m_value) < 0.000000001) Then
        Return 0
      Else
        Return Me.m_value.CompareTo(dblOther)
      End If
    End Function

#End Region

#Region "Assorted properties & methods"

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Read looks for the same "number" key, so the two methods must change together.
      writer.SetDouble("number", Me.m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Me.m_value = reader.GetDouble("number")
      Return True
    End Function
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

#End Region

    ''' <summary>
    ''' Provides an Proxy interface for the Grasshopper Numbers.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Number)

      ''' <summary>
      ''' Initializes a new instance of the GH_Proxy class.
      ''' </summary>
      ''' <param name="Value">Number to proxy.</param>
      Public Sub New(ByVal Value As GH_Number)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim number As Double
        ' A failed parse sets the owner to NaN instead of keeping the old value, so a bad edit
        ' leaves an invalid number.
        If GH_Convert.ToDouble([in], number, GH_Conversion.Both) Then
          Me.Owner.Value = number
          Return True
        Else
          Me.Owner.Value = Double.NaN
          Return False
        End If
      End Function
      Public Overrides Function ToString() As String
        'Special cases come first!
        If (Double.IsPositiveInfinity(Me.Owner.Value)) Then Return String.Format("{0}", Double.PositiveInfinity)
        If (Double.IsNegativeInfinity(Me.Owner.Value)) Then Return String.Format("{0}", Double.NegativeInfinity)
        If (Double.IsNaN(Me.Owner.Value)) Then Return String.Format("{0}", Double.NaN)
        ' Double.Epsilon is the smallest positive subnormal Double, not a tolerance.
        If (Me.Owner.Value = Double.Epsilon) Then Return "Epsilon"
        If (Me.Owner.Value = Math.PI) Then Return "Pi"
        If (Me.Owner.Value = Math.E) Then Return "e"

        Return Me.Owner.ToString
      End Function


      <Description("The scientific numeric format of the value")> _
      <DisplayName("Scientific notation")> _
      <Category("Format")> _
      Public ReadOnly Property FormatScientific() As String
        Get
          If (Double.IsPositiveInfinity(Me.Owner.Value)) Then Return "Positive Infinity"
          If (Double.IsNegativeInfinity(Me.Owner.Value)) Then Return "Negative Infinity"
          ' Infinities are handled first, so only NaN or Rhino's unset value reach "Invalid" here.
          If (Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value)) Then Return "Invalid"

          ' The "E" format gives six decimals. For example, 1234.5 shows as "1.234500E+003".
          Return String.Format("{0:E}", Me.Owner.Value)
        End Get
      End Property

      <Description("The sign of the number")> _
      <Category("Format")> _
      Public ReadOnly Property Sign() As String
        Get
          If (Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value)) Then Return "Invalid"
          ' Negative zero also lands here, because -0.0 = 0.0 is true.
          If (Me.Owner.Value = 0.0) Then Return "no sign"
          If (Me.Owner.Value > 0.0) Then Return "positive"
          If (Me.Owner.Value < 0.0) Then Return "negative"

          Return "unspecified"
        End Get
      End Property

      <Category("Format")> _
      <Description("Number")> _
      <DisplayName("Number")> _
      Public ReadOnly Property Number() As String
        Get
          If (Not Rhino.RhinoMath.IsValidDouble(Me.Owner.Value)) Then Return "Invalid"

          Dim dblAbs As Double = Me.Owner.Value
          ' Rounding to 12 decimals hides floating-point noise before the round-trip "R" format.
          ' For example, 0.1 + 0.2, which is 0.30000000000000004, shows as "0.3".
          dblAbs = Math.Round(dblAbs, 12)

          Return String.Format("{0:R}", dblAbs)
        End Get
      End Property
    End Class

  End Class


End Namespace
