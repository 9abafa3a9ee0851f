' Wraps a single Double so it can travel through the goo data system: it copies, validates,
' formats, casts to and from other objects, and stores the value under the key "number". The
' quick-cast members give a type tag, a hash, a distance and an ordering, and they convert the
' value to bool, int, text, complex or a grey colour, while matrix, point, vector and interval
' requests throw. A nested proxy lets an editor parse text into the owner's value, setting NaN
' when parsing fails. The proxy also exposes read-only formatted views of the value for
' inspection.
Imports System
Imports System.Drawing
Imports System.ComponentModel

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization


Namespace Grasshopper.Kernel.Types

  Public Class GH_Number
    Inherits GH_Goo(Of Double)
    Implements IGH_QuickCast
    '------------------------------------------------------------------------------------------------------------------------
    '   Constructors
    '------------------------------------------------------------------------------------------------------------------------

    Public Sub New()
    End Sub
    Public Sub New(number As Double)
      MyBase.New(number)
    End Sub
    ''' <summary>
    ''' Copies only the stored double through other.Value, so a Nothing argument fails on that
    ''' member access.
    ''' </summary>
    Public Sub New(other As GH_Number)
      MyBase.New(other.Value)
    End Sub

    '------------------------------------------------------------------------------------------------------------------------
    '   Overridden Methods
    '------------------------------------------------------------------------------------------------------------------------

    Public Overrides Function Duplicate() As IGH_Goo
      ' Both duplication paths go through the copy constructor, so each returns a new instance
      ' holding the same double.
      Return DuplicateNumber()
    End Function

    Public Function DuplicateNumber() As GH_Number
      Return New GH_Number(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' This is the same check the proxy's inspection properties use before they report
        ' "Invalid".
        Return RhinoMath.IsValidDouble(Me.m_value)
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatDoubleValidity(Me.m_value, "Number")
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDouble(Me.m_value)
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

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' The converter writes straight into the stored value by reference, and its success flag is
      ' returned unchanged.
      Return GH_Convert.ToDouble(source, Me.m_value, GH_Conversion.Both)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds only when T can hold a GH_TypeLib.t_double. The value is boxed to Object first
      ' because DirectCast cannot convert a Double directly to an open generic T. Any rejected T
      ' returns False and leaves target untouched.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_double)) Then
        Dim obj_double As Object = Me.m_value
        target = DirectCast(obj_double, T)
        Return (True)
      End If

      Return (False)
    End Function

#Region "QuickCasting"
    ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.num
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to 9 decimals before hashing makes values that differ only beyond that point
      ' usually hash alike, matching the 1e-9 tolerance in QC_CompareTo. For example, 1.0000000001
      ' and 1.0 both hash as 1.0. Two values near a rounding boundary can still land on different
      ' sides.
      Return (System.Math.Round(Me.m_value, 9).GetHashCode())
    End Function
    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Select Case (other.QC_Type)
        ' Booleans are measured through their integer form, in the same way as integers.
        Case Is = GH_QuickCastType.bool : Return Math.Abs(CDbl(other.QC_Int) - Me.m_value)
        Case Is = GH_QuickCastType.int : Return Math.Abs(CDbl(other.QC_Int) - Me.m_value)
        Case Is = GH_QuickCastType.num : Return Math.Abs(CDbl(other.QC_Num) - Me.m_value)
        ' Text comparison is handed to the text's own distance rule by wrapping this number's
        ' formatted string.
        Case Is = GH_QuickCastType.text : Return (other.QC_Distance(New GH_String(GH_Format.FormatDouble(Me.m_value))))
      End Select
      ' Any type tag not listed above falls through to this throw.
      Throw New InvalidOperationException("GH_Number.QC_Distance cannot be called with a parameter of type " & other.GetType().FullName)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Any non-zero value gives True, and so does NaN, because NaN <> 0 is True.
      Return Me.m_value <> 0.0
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Dim c As New Complex(Me.m_value)

      Return (c)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Matrix() As Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Matrix")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' Convert.ToInt32 rounds half to even, so 2.5 gives 2 and 3.5 gives 4. It throws
      ' OverflowException for NaN, infinities or values outside the Int32 range.
      Return Convert.ToInt32(Me.m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Return (Me.m_value)
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return (GH_Format.FormatDouble(Me.m_value))
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Pt() As Geometry.Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Vec() As Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      ' The value is clamped to [0,1] and then scaled to a grey level. Values at or below 0 give
      ' black and values at or above 1 give white. For example, 0.5 becomes 127.5, which rounds
      ' half to even to 128.
      Dim gr As Integer = Convert.ToInt32(255 * Math.Min(Math.Max(Me.m_value, 0.0), 1.0))
      Dim c As [Color] = Color.FromArgb(gr, gr, gr)
      Return c
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Function QC_Interval() As Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New InvalidCastException("GH_Number cannot be cast to Rhino.Geometry.Interval")
    End Function
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different kinds are ordered by their type tag first, so numbers never interleave
      ' with other kinds.
      If Me.QC_Type <> other.QC_Type Then Return Me.QC_Type.CompareTo(other.QC_Type)

      Dim n As Double = other.QC_Num
      ' Values within 1e-9 count as equal, so 2.0 and 2.0000000005 give 0. Everything else follows
      ' Double.CompareTo.
      If Math.Abs(n - Me.m_value) < (0.000000001) Then Return (0)

      Return (Me.m_value.CompareTo(n))
    End Function
#End Region

#Region "Data Interfaces"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key must match the one Read looks up.
      writer.SetDouble("number", m_value)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim dbl As Double = 0.0
      ' Success is reported without any check on the read value.
      dbl = reader.GetDouble("number")
      Me.m_value = dbl

      Return (True)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
#End Region
    ''' <summary>
    ''' Editor-side wrapper that parses user text into the owner and offers read-only formatted
    ''' views of its value.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Number)

      Public Sub New(Value As GH_Number)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return (True)
        End Get
      End Property

      Public Overrides Function FromString(input As String) As Boolean
        Dim dbl As Double = 0.0
        ' On a failed parse the owner is set to NaN, which makes it invalid, and False is
        ' returned.
        If (GH_Convert.ToDouble(input, dbl, GH_Conversion.Both)) Then
          Owner.Value = dbl
          Return (True)
        End If
        Owner.Value = Double.NaN
        Return (False)
      End Function

      Public Overrides Function ToString() As String
        ' Special values get named labels before general formatting. Pi, e and Epsilon match only
        ' by exact equality, so 3.14159 is shown as a plain number.
        If Double.IsPositiveInfinity(Owner.Value) Then
          Return String.Format("{0}", Double.PositiveInfinity)
        End If

        If Double.IsNegativeInfinity(Owner.Value) Then
          Return String.Format("{0}", Double.NegativeInfinity)
        End If

        If Double.IsNaN(Owner.Value) Then
          Return String.Format("{0}", Double.NaN)
        End If

        If Owner.Value = Double.Epsilon Then
          Return "Epsilon"
        End If

        If Owner.Value = Math.PI Then
          Return "Pi"
        End If

        If Owner.Value = Math.E Then
          Return "e"
        End If

        ' Falls back to the owner's formatting through GH_Format.FormatDouble.
        Return Owner.ToString
      End Function

#Region "Properties for user inspection"

      <Category("Format")>
      <Description("The scientific numeric format of the value")>
      <DisplayName("Scientific notation")>
      Public ReadOnly Property FormatScientific() As String
        Get
          ' Infinities are tested before the general validity check so they get their own labels
          ' instead of "Invalid".
          If Double.IsPositiveInfinity(Owner.Value) Then
            Return "Positive Infinity"
          End If

          If Double.IsNegativeInfinity(Owner.Value) Then
            Return "Negative Infinity"
          End If

          If Not RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          End If
          ' The "E" format uses six mantissa decimals and a three-digit exponent, so 1234.5
          ' becomes "1.234500E+003" under an invariant-style culture.
          Return String.Format("{0:E}", Owner.Value)
        End Get
      End Property

      <Category("Format")>
      <Description("The sign of the number")>
      Public ReadOnly Property Sign() As String
        Get
          If Not RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          End If

          ' Negative zero compares equal to 0, so it also reports "no sign".
          If Owner.Value = 0 Then
            Return "no sign"
          End If

          If Owner.Value > 0 Then
            Return "positive"
          End If

          If Owner.Value < 0 Then
            Return "negative"
          End If

          Return "unspecified"
        End Get
      End Property

      <DisplayName("Number")>
      <Category("Format")>
      <Description("Number")>
      Public ReadOnly Property Number() As String
        Get
          If Not RhinoMath.IsValidDouble(Owner.Value) Then
            Return "Invalid"
          End If

          Dim val As Double = Owner.Value
          ' Rounding to 12 decimals before round-trip formatting hides binary noise. For example,
          ' 0.1+0.2 stores 0.30000000000000004 but prints "0.3".
          val = Math.Round(val, 12)
          Return String.Format("{0:R}", val)
        End Get
      End Property

#End Region

    End Class

  End Class

End Namespace
