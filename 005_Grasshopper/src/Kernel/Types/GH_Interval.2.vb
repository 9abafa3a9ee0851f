' Wraps a Rhino Interval as Grasshopper goo so it can be duplicated, cast, serialized and read by
' quick-cast consumers. A new instance starts as an unset interval, and IsValid accepts every
' value, unset included. Quick casts treat the interval as a number through its midpoint:
' QC_Complex, QC_Int, QC_Pt and QC_Vec are all built on QC_Num. Write and Read round-trip the two
' bounds under the keys t0 and t1. The nested proxy exposes the bounds as editable strings and
' assigns a newly built Interval on every edit, rather than changing the old one in place.
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.Reflection
Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types


  ''' <summary>
  ''' Represents a 1-dimensional limit goo.
  ''' </summary>
  Public Class GH_Interval
    Inherits GH_Goo(Of Interval)
    Implements IGH_QuickCast

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Interval"/> class.
    ''' </summary>
    Public Sub New()
      Value = Interval.Unset
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Interval"/> class.
    ''' </summary>
    Public Sub New(bounds As Interval)
      Value = bounds
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Interval"/> class.
    ''' </summary>
    Public Sub New(item As GH_Interval)
      Value = item.Value
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInterval()
    End Function

    Public Function DuplicateInterval() As GH_Interval
      ' Interval is a structure, so passing Value copies both bounds and the duplicate shares
      ' nothing with this instance.
      Return New GH_Interval(Value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return ""
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino.Geometry.Interval"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Interval"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return Value.ToString
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      If source Is Nothing Then Return False

      If TypeOf source Is GH_Interval Then
        Value = DirectCast(source, GH_Interval).Value
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The first branch checks against the runtime type of the wrapped Interval, so asking for
      ' Interval or Object yields the raw structure. Asking for GH_Interval or IGH_Goo falls to
      ' the second branch, which yields a duplicate.
      If GetType(T).IsAssignableFrom(Value.GetType) Then
        target = DirectCast(CType(Value, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Interval)) Then
        target = DirectCast(CType(Duplicate(), Object), T)
        Return True
      End If

      Return False
    End Function

    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        ' The flags are OR-ed, so a consumer that looks for numbers also accepts this goo and
        ' reads its midpoint through QC_Num.
        Return GH_QuickCastType.type_interval Or GH_QuickCastType.type_num
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return Value.GetHashCode()
    End Function

    Public Function QC_Distance(other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Return QuickCast.Distance(Me, other)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_CompareTo(other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      Return QuickCast.CompareTo(Me, other)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Return False
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As Color Implements IGH_QuickCast.QC_Col
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Return New Complex(QC_Num(), 0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Return Nothing
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      ' CInt rounds half to even, so an interval from 2 to 5 has Mid 3.5 and gives 4, while 1 to 4
      ' has Mid 2.5 and gives 2. A midpoint outside the Integer range raises an OverflowException.
      Return CInt(QC_Num)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      ' The midpoint is the single number every numeric quick cast of this interval derives from.
      Return Value.Mid
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return New Point3d(QC_Num, 0, 0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Return New Vector3d(QC_Num, 0, 0)
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return ToString()
    End Function

    <Browsable(False)>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The key names t0 and t1 must match the ones Read looks up, or stored bounds come back as
      ' 0.
      writer.SetDouble("t0", Value.T0)
      writer.SetDouble("t1", Value.T1)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim t0 As Double, t1 As Double
      ' The result of TryGetDouble is not checked, so a missing key leaves that bound at its
      ' initial 0 and Read still reports success.
      reader.TryGetDouble("t0", t0)
      reader.TryGetDouble("t1", t1)
      Value = New Interval(t0, t1)
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' The text must hold exactly two comma-separated parts, so "2,5" gives the interval 2 to 5,
      ''' while "1,2,3" or "7" return False and leave the value unchanged.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Dim s As String() = [in].Split(","c)
        If s.Length <> 2 Then Return False

        Dim t0 As Double, t1 As Double
        ' Both parts must convert before anything is assigned, so a half-valid string such as
        ' "2,x" changes nothing.
        If GH_Convert.ToDouble(s(0), t0, GH_Conversion.Primary) AndAlso GH_Convert.ToDouble(s(1), t1, GH_Conversion.Primary) Then
          Owner.Value = New Interval(t0, t1)
          Return True
        End If

        Return False
      End Function

      <Description("Start of numeric domain")>
      <Category("Domain")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property T0 As String
        Get
          Return Owner.Value.T0.ToString()
        End Get
        Set(value As String)
          Dim d As Double
          ' The setter keeps T1 and replaces only T0. Text that does not convert is silently
          ' ignored, leaving the interval as it was.
          If GH_Convert.ToDouble(value, d, GH_Conversion.Both) Then
            Owner.Value = New Interval(d, Owner.Value.T1)
          End If
        End Set
      End Property

      <Description("End of numeric domain")>
      <Category("Domain")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property T1 As String
        Get
          Return Owner.Value.T1.ToString()
        End Get
        Set(value As String)
          Dim d As Double
          If GH_Convert.ToDouble(value, d, GH_Conversion.Both) Then
            Owner.Value = New Interval(Owner.Value.T0, d)
          End If
        End Set
      End Property

      <Description("Middle of numeric domain")>
      <Category("Properties")>
      Public ReadOnly Property Middle As String
        Get
          Return Owner.Value.Mid.ToString()
        End Get
      End Property

      <Description("Length of numeric domain")>
      <Category("Properties")>
      Public Property Length As String
        Get
          Return Owner.Value.Length.ToString()
        End Get
        Set(value As String)
          Dim z As Double
          If GH_Convert.ToDouble(value, z, GH_Conversion.Both) Then
            ' The start stays fixed and the end moves, so the interval 2 to 5 given length 10
            ' becomes 2 to 12. A negative length produces a decreasing interval.
            Owner.Value = New Interval(Owner.Value.T0, Owner.Value.T0 + z)
          End If
        End Set
      End Property

      <Description("Increasing interval bounds")>
      <Category("Properties")>
      Public Property IsIncreasing As Boolean
        Get
          Return Owner.Value.IsIncreasing
        End Get
        Set(value As Boolean)
          ' Swapping the bounds flips the direction, so the interval 5 to 2 set to increasing
          ' becomes 2 to 5. Nothing happens when the direction already matches.
          If Owner.Value.IsIncreasing <> value Then
            Owner.Value = New Interval(Owner.Value.T1, Owner.Value.T0)
          End If
        End Set
      End Property

      <Description("Increasing interval bounds")>
      <Category("Properties")>
      Public Property IsNormalized As Boolean
        Get
          ' The getter compares the bounds exactly against 0 and 1, so 0 to 0.9999 does not count
          ' as normalized.
          Return Owner.Value.T0 = 0.0 AndAlso Owner.Value.T1 = 1.0
        End Get
        Set(value As Boolean)
          ' Only True has an effect: it replaces the bounds with 0 to 1. Setting False leaves the
          ' interval untouched.
          If value Then
            Owner.Value = New Interval(0.0, 1.0)
          End If
        End Set
      End Property

      Public Sub New(item As GH_Interval)
        MyBase.New(item)
      End Sub
    End Class
  End Class
End Namespace
