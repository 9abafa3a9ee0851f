' Wraps a Boolean flag as Grasshopper goo. Its quick-cast members map True to 1 and False to 0 for
' numbers, points, vectors, colours, intervals and matrices. The flag is stored with SetBoolean
' under "Data" after the base data, and Read takes it back the same way. The nested proxy parses
' "True" or "False" text into the owner's flag and normalises typed text.
Imports System.ComponentModel
Imports Rhino.Geometry
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Defines a class that can contain a boolean value.
''' </summary>
Partial Public Class GH_Boolean
  Inherits GH_Goo(Of Boolean)
  Implements IGH_QuickCast

  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateBoolean()
  End Function
  Public Function DuplicateBoolean() As GH_Boolean
    Return New GH_Boolean(Me)
  End Function

  ''' <summary>
  ''' Booleans are always valid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return True 'Always valid.
    End Get
  End Property

  ''' <summary>
  ''' Simple printing.
  ''' </summary>
  Public Overrides Function ToString() As String
    ' The flag is printed with its numeric form, for example "True (1)", matching the 1/0 mapping
    ' used by the quick-cast members.
    If (m_value = True) Then
      Return "True (1)"
    Else
      Return "False (0)"
    End If
  End Function

  ''' <summary>
  ''' A string with a short elucidation of what a [object] is.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a boolean flag."
    End Get
  End Property
  ''' <summary>
  ''' A string uniquely identifying the actual type of the object.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Boolean"
    End Get
  End Property

  ''' <summary>
  ''' Casting functions.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If (source Is Nothing) Then
      Return False
    End If

    ' The conversion writes straight into m_value, and any failed cast gives False.
    If (GH_Convert.CommonCastFrom(source, m_value)) Then
      Return True
    End If

    Return False
  End Function
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If (GH_Convert.CommonCastTo(Value, target)) Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Fast casting.
  ''' </summary>
  Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
    Get
      Return GH_QuickCastType.bool
    End Get
  End Property
  ''' <summary>
  ''' Fast hashing.
  ''' </summary>
  Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
    Return MakeHashCode(m_value)
  End Function
  ''' <summary>
  ''' Fast distance measurements.
  ''' </summary>
  Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
    ' A missing other gives distance 0, the same as two equal flags.
    If (other Is Nothing) Then
      Return 0.0
    End If
    ' This is an absolute difference. Differing values give 1, and equal values give 0.
    Return System.Math.Abs(If(m_value, 1, 0) - If(other.QC_Bool(), 1, 0))
  End Function

  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
    Return Value
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
    ' IIf evaluates both branches and returns Object, which is converted back to Complex on
    ' return.
    Return IIf(m_value, Complex.One, Complex.Zero)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
    Return If(m_value, 1, 0)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
    Return If(m_value, 1, 0)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Text() As String Implements IGH_QuickCast.QC_Text
    Return m_value.ToString()
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
    ' True sets every coordinate to 1, giving (1,1,1), and False gives the origin. The same holds
    ' for QC_Vec below.
    Dim cv As Integer = If(m_value, 1, 0)
    Return New Point3d(cv, cv, cv)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
    Dim cv As Integer = If(m_value, 1, 0)
    Return New Vector3d(cv, cv, cv)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
    Dim cv As Integer = If(m_value, 1, 0)
    ' Colour channels run from 0 to 255, so True gives ARGB (255,1,1,1), an almost black opaque
    ' colour, and False gives opaque black.
    Return System.Drawing.Color.FromArgb(255, cv, cv, cv)
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
    ' True gives the interval from 1 to 0, which has start 1 and end 0. False gives the interval
    ' from 0 to 0.
    Return New Interval(If(m_value, 1, 0), CInt(0))
  End Function
  <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
  Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
    ' The flag sets the row count of a one-column matrix: True gives 1 by 1 and False gives 0 by
    ' 1.
    Return New Matrix(If(m_value, 1, 0), 1)
  End Function

  Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
    ' Boolean.CompareTo orders False before True. Unlike QC_Distance, other is used without a
    ' Nothing test.
    Return m_value.CompareTo(other.QC_Bool)
  End Function

  Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
    If (Not MyBase.Write(writer)) Then
      Return False
    End If

    Return writer.SetBoolean("Data", m_value)
  End Function
  Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    If (Not MyBase.Read(reader)) Then
      Return False
    End If

    ' GetBoolean fills m_value by reference, and its result is what this method returns.
    Return reader.GetBoolean("Data", m_value)
  End Function

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_Proxy(Me)
  End Function

  Partial Private Class GH_Proxy
    Inherits GH_GooProxy(Of GH_Boolean)

    Public Overrides ReadOnly Property IsParsable As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Function FromString(ByVal [in] As String) As Boolean
      Dim in_bool As Boolean
      ' Boolean.TryParse accepts "True" or "False" in any case, but not "1" or "0". On success the
      ' flag is set before the base FromString runs. Other text leaves the flag unchanged and
      ' returns False.
      If (Boolean.TryParse([in], in_bool)) Then
        Owner.m_value = in_bool
        Return MyBase.FromString([in])
      End If

      Return False
    End Function
    Public Overrides Function MutateString(ByVal [in] As String) As String
      Dim in_bool As Boolean
      ' Parsable text is normalised, so "true" becomes "True". Anything else goes to the base
      ' implementation.
      If (Boolean.TryParse([in], in_bool)) Then
        Return in_bool.ToString()
      End If

      Return MyBase.MutateString([in])
    End Function

    <Description("Boolean flag")>
    <Category("Properties")>
    <DisplayName("Value")>
    Public ReadOnly Property BooleanValue As String
      Get
        Return Owner.m_value.ToString()
      End Get
    End Property

    Public Overrides ReadOnly Property Valid As Boolean
      Get
        Return Owner.IsValid
      End Get
    End Property
  End Class

End Class
End Namespace
