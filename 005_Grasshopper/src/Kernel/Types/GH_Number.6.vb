Imports System.Reflection
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Double goo wrapper class, makes sure that double derived classes can be used in Grasshopper.
  ''' </summary>
  Public Class GH_Number
    Inherits GH_Goo(Of Double)
    Implements IGH_QuickCast

    ''' <summary>
    ''' Constructs a new, empty Number wrapper.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a number wrapper around a Double value.
    ''' </summary>
    ''' <param name="number">Number to wrap.</param>
    Public Sub New(ByVal number As Double)
      MyBase.New(number)
    End Sub

    ''' <summary>
    ''' Creates a 1:1 duplicate of a number wrapper.
    ''' </summary>
    ''' <param name="other">Number wrapper to duplicate.</param>
    Public Sub New(ByVal other As GH_Number)
      ' A Double is a value type, so copying the value is already a full duplicate.
      MyBase.New(other.Value)
    End Sub

    ''' <summary>
    ''' Duplicate is the deep-copy constructor for all IGH_Goo classes. This 
    ''' means that anything referenced must be duplicated. Value types (int, 
    ''' double etc.) or structures (Point3d, Plane, etc.) don't need to be duplicated. You should not
    ''' try to duplicate the geometrical content of reference types. So in this 
    ''' context the copy constructor performs a deep copy of the reference 
    ''' information.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Returns a new wrapper; changing the copy never affects this instance.
      Return DuplicateNumber()
    End Function

    Public Function DuplicateNumber() As GH_Number
      Return New GH_Number(Me)
    End Function

    ''' <summary>
    ''' Gets a value indicating whether or not this Number is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return Rhino.RhinoMath.IsValidDouble(m_value)
      End Get
    End Property

    ''' <summary>
    ''' Gets the internal number formatted as a string.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatDouble(m_value)
    End Function

    ''' <summary>
    ''' Gets the explanation of this Number type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "A double-precision, floating point number"
      End Get
    End Property

    ''' <summary>
    ''' Gets the name of this Number type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Number"
      End Get
    End Property

    ''' <summary>
    ''' Tries to cast a .NET or RhinoCommon object to a number.
    ''' </summary>
    ''' <param name="source">Source object, Numbers and structs of the following types
    ''' are supported by this caster method:
    ''' - int|byte|Boolean
    ''' - long
    ''' - float|double
    ''' - Rhino.Geometry.Point3f|Rhino.Geometry.Vector3f
    ''' - Rhino.Geometry.Point3d|Rhino.Geometry.Vector3d
    ''' - Rhino.Geometry.Interval
    ''' - System.Char|System.String
    ''' - GH_Point|GH_Vector|GH_Number|GH_Interval1D
    ''' - GH_Boolean|GH_Integer
    ''' Ensure that all other non-terminal classes have been checked before calling this function.</param>
    ''' <returns>If the method succeeded, True is returned.
    ''' If the method failed, False is returned.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToDouble(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' This holds for Double itself and for any base type or interface of Double, such as Object;
      ' the value is boxed first so DirectCast can convert it to T.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
        Dim tmp As Object = Me.m_value
        target = DirectCast(tmp, T)
        Return True
      End If

      Return False
    End Function

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.num
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to 9 decimals makes values that differ only past the ninth decimal hash alike;
      ' 1.0000000001 and 1.0000000002 both hash as 1.0.
      Return Math.Round(Me.m_value, 9).GetHashCode()
    End Function

    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case (other.QC_Type)
        ' Booleans and integers are measured through their integer form, so the distance is the
        ' plain absolute difference.
        Case GH_QuickCastType.bool, GH_QuickCastType.int : Return Math.Abs(other.QC_Int() - Me.m_value)
        Case GH_QuickCastType.num : Return Math.Abs(other.QC_Num() - Me.m_value)
        ' Text is compared as text: this number is formatted and the string decides the distance.
        Case GH_QuickCastType.text : Return other.QC_Distance(New GH_String(GH_Format.FormatDouble(Me.m_value)))
        ' Only boolean, integer, number and text operands are supported; any other type throws.
        Case Else : Throw New InvalidOperationException("GH_Number.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Any nonzero value, including NaN, counts as True.
      Return Not (Me.m_value = 0)
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Dim tmp As New Complex(Me.m_value)
      Return tmp
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' CInt rounds to the nearest integer with ties to even (2.5 gives 2, 3.5 gives 4) and throws
      ' OverflowException outside the Int32 range.
      Return CInt(Me.m_value)
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return Me.m_value
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatDouble(Me.m_value)
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Pt() As Rhino.Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Point3d")
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Vector3d")
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Col() As Drawing.Color Implements IGH_QuickCast.QC_Col
      ' The value is clamped to 0..1 and scaled to a grey level: 0.5 gives 127.5, which CInt
      ' rounds to 128; -3 gives black and 2 gives white.
      Dim col As Integer = CInt(Math.Min(Math.Max(Me.m_value, 0), 1) * 255)
      Return Drawing.Color.FromArgb(col, col, col)
    End Function

    <ComponentModel.Browsable(False)> _
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Interval")
    End Function

    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast types are ordered by their type first, so QC_Num is only
      ' read from another number.
      If Not (Me.QC_Type = other.QC_Type) Then Return Me.QC_Type.CompareTo(other.QC_Type)
      Dim d As Double = other.QC_Num()
      ' Numbers closer than 1e-9 count as equal, so 1.0 and 1.0000000005 compare as 0 even though
      ' they differ.
      If Math.Abs(d - Me.m_value) < 0.000000001 Then Return 0
      Return Me.m_value.CompareTo(d)
    End Function

    ''' <summary>
    ''' The method that serializes this object to a GH_IO.IWriter.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("number", m_value)
      Return True
    End Function

    ''' <summary>
    ''' The method that deserializes this object from a GH_IO.IReader.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The key must match the one used in Write.
      Me.m_value = reader.GetDouble("number")
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Number)

      Public Sub New(ByVal Value As GH_Number)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim value As Double
        If GH_Convert.ToDouble([in], value, GH_Conversion.Both) Then
          m_owner.Value = value
          Return True
        End If

        ' A failed parse sets the value to NaN rather than keeping the old value, so bad input
        ' shows as invalid.
        m_owner.Value = Double.NaN
        Return False

      End Function

      Public Overrides Function ToString() As String
        If Double.IsPositiveInfinity(m_owner.Value) Then Return String.Format("{0}", Double.PositiveInfinity)
        If Double.IsNegativeInfinity(m_owner.Value) Then Return String.Format("{0}", Double.NegativeInfinity)
        If Double.IsNaN(m_owner.Value) Then Return String.Format("{0}", Double.NaN)
        ' Double.Epsilon is the smallest positive double, not a rounding tolerance; these names
        ' appear only on exact equality.
        If m_owner.Value = Double.Epsilon Then Return "Epsilon"
        If m_owner.Value = Math.PI Then Return "Pi"
        If m_owner.Value = Math.E Then Return "e"
        Return m_owner.ToString()
      End Function

      <Description("The scientific numeric format of the value")> _
      <Category("Format")> _
      <DisplayName("Scientific notation")> _
      Public ReadOnly Property FormatScientific() As String
        Get
          ' Infinities get their own labels; any other value that IsValidDouble rejects shows as
          ' Invalid.
          If Double.IsPositiveInfinity(m_owner.Value) Then
            Return "Positive Infinity"
          Else
            If Double.IsNegativeInfinity(m_owner.Value) Then
              Return "Negative Infinity"
            Else
              If Not Rhino.RhinoMath.IsValidDouble(m_owner.Value) Then
                Return "Invalid"
              Else
                Return [String].Format("{0:E}", m_owner.Value)
              End If
            End If
          End If
        End Get
      End Property
      <Description("The sign of the number")> _
      <Category("Format")> _
      Public ReadOnly Property Sign() As String
        Get
          If Not Rhino.RhinoMath.IsValidDouble(m_owner.Value) Then Return "Invalid"
          ' Negative zero equals 0.0 here, so it also reports no sign.
          If m_owner.Value = 0.0 Then Return "no sign"
          If m_owner.Value > 0.0 Then Return "positive"
          If m_owner.Value < 0.0 Then Return "negative"
          Return "unspecified"
        End Get
      End Property

      <Description("Number")> _
      <Category("Format")> _
      <DisplayName("Number")> _
      Public ReadOnly Property Number() As String
        Get
          If Not Rhino.RhinoMath.IsValidDouble(m_owner.Value) Then Return "Invalid"
          Dim r As Double = m_owner.Value
          ' Rounding to 12 decimals drops binary noise before the round-trip format: 0.1 + 0.2
          ' (0.30000000000000004) shows as 0.3.
          r = Math.Round(r, 12)
          Return [String].Format("{0:R}", r)
        End Get
      End Property

    End Class

  End Class

End Namespace
