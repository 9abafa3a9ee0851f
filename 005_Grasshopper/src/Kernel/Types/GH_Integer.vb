Imports GH_IO.Serialization
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Goo wrapper for 32-bit integers.
  ''' </summary>
  Public Class GH_Integer
    Inherits GH_Goo(Of Integer)
    Implements IGH_QuickCast

#Region "Construction"
    Public Sub New()
    End Sub
    Public Sub New(ByVal value As Integer)
      MyBase.New(value)
    End Sub
    Public Sub New(ByVal other As GH_Integer)
      MyBase.New(other.Value)
    End Sub

    ''' <summary>
    ''' Duplicate and DuplicateInteger both build a new wrapper through the copy constructor, which
    ''' copies only the integer.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInteger()
    End Function
    Public Function DuplicateInteger() As GH_Integer
      Return New GH_Integer(Me)
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatInteger(m_value)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A 32-bit signed integer"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Integer"
      End Get
    End Property
#End Region

#Region "Casting"
    ''' <summary>
    ''' Passes m_value as the output argument of GH_Convert.ToInt32, with both conversion modes
    ''' allowed. The proxy's FromString uses the same call, so typed text and cast inputs follow one
    ''' set of rules.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToInt32(source, m_value, GH_Conversion.Both)
    End Function
    ''' <summary>
    ''' Targets are tried as Integer, then Double, then GH_Number. A request for Object therefore
    ''' gets the boxed Integer, and a request for Double gets the widened value, so 7 becomes 7.0.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_int32) Then
        Dim obj As Object = m_value
        target = DirectCast(obj, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_double) Then
        Dim obj As Object = CDbl(m_value)
        target = DirectCast(obj, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_number) Then
        Dim obj As Object = New GH_Number(m_value)
        target = DirectCast(obj, T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "Quick cast"
    ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.int
      End Get
    End Property
    ''' <summary>
    ''' The hash is the Int32's own hash code, which equals the value itself.
    ''' </summary>
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode()
    End Function
    ''' <summary>
    ''' Booleans and integers both come back through QC_Int and numbers through QC_Num. In each case
    ''' the distance is the absolute difference, so 3 against 7.5 gives 4.5. For text the roles
    ''' swap, and the other side measures against this value rendered as a GH_String. Any other kind
    ''' throws.
    ''' </summary>
    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.bool, GH_QuickCastType.int
          Return Math.Abs(CDbl(other.QC_Int()) - m_value)
        Case GH_QuickCastType.num
          Return Math.Abs(other.QC_Num() - m_value)
        Case GH_QuickCastType.text
          Return other.QC_Distance(New GH_String(GH_Format.FormatInteger(m_value)))
        Case Else
          Throw New InvalidOperationException("GH_Integer.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
      End Select
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Any nonzero value is True, so -1 and 5 both give True. Only 0 gives False.
      Return m_value <> 0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Return m_value
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      ' Widening to Double is exact for every Int32, so QC_Num never loses precision.
      Return m_value
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatInteger(m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return New Complex(m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' Integers are taken as ARGB values.
      Return System.Drawing.Color.FromArgb(m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      ' Points, vectors and matrices have no integer mapping, so those quick casts throw
      ' InvalidCastException instead of returning a value.
      Throw New InvalidCastException("GH_Integer cannot be converted to Rhino.Geometry.Point3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Integer cannot be converted to Rhino.Geometry.Vector3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      ' The interval always starts at 0 and ends at the value, so 5 gives [0, 5] and -3 gives [0,
      ' -3], a decreasing interval.
      Return New Interval(0.0, m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Integer cannot be converted to Rhino.Geometry.Matrix")
    End Function
    ''' <summary>
    ''' Values of different kinds are ordered only by their GH_QuickCastType values. Same-kind
    ''' values compare numerically, reading the other side through QC_Int.
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      If QC_Type <> other.QC_Type Then Return QC_Type.CompareTo(other.QC_Type)
      Return m_value.CompareTo(other.QC_Int())
    End Function
#End Region

#Region "Serialization"
    ''' <summary>
    ''' Stores the value under "number", the key Read expects. Renaming it on one side only stops
    ''' saved data from reading back.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetInt32("number", m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetInt32("number")
      Return True
    End Function
#End Region

#Region "Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Integer)
      Public Sub New(ByVal owner As GH_Integer)
        MyBase.New(owner)
      End Sub
      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property
      ''' <summary>
      ''' On a failed conversion the owner's value is left as it was and False is returned.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim value As Integer
        If Not GH_Convert.ToInt32([in], value, GH_Conversion.Both) Then Return False
        Owner.Value = value
        Return True
      End Function
      <Category("Format"), Description("Hexadecimal notation of the integer")>
      Public ReadOnly Property Hexadecimal As String
        Get
          ' X8 pads to eight hex digits and shows negatives in two's complement, so 255 gives
          ' 0x000000FF and -1 gives 0xFFFFFFFF.
          Return String.Format("0x{0:X8}", Owner.Value)
        End Get
      End Property
    End Class
#End Region
  End Class

End Namespace
