' Wraps a RhinoCommon Interval as Grasshopper data so that it can be cast, compared, stored and
' edited. The value sits in the inherited m_value field, and every member reads or writes that one
' field. The IGH_QuickCast members give fast typed access: only the interval and text accessors
' return a value, and the other accessors throw. Write and Read must use the same "Interval" key
' and the same endpoint order so that a saved value round-trips. The nested proxy lets a property
' grid edit the endpoints and derived values of the owning instance in place.
Imports System.ComponentModel
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Namespace Grasshopper.Kernel.Types
  Public Class GH_Interval
    Inherits GH_Goo(Of Interval)
    Implements IGH_QuickCast

#Region "Constructors"

    ''' <summary>
    ''' Leaves m_value at the default Interval, with both endpoints at zero.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal interval As Interval)
      Me.m_value = interval
    End Sub
    Public Sub New(ByVal other As GH_Interval)
      ' Interval is a structure, so the new instance holds its own copy and later edits to either
      ' object do not reach the other.
      MyBase.New(other.Value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateInterval()
    End Function

    Public Function DuplicateInterval() As GH_Interval
      Return New GH_Interval(Me)
    End Function
#End Region

#Region "数据属性"

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Validity comes from Rhino's own Interval check; this class adds no extra rules.
        Return Me.m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatIntervalValidity(Me.m_value, "区间", False, False)
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "数字区间"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Domain" '区间
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatInterval(m_value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHInterval(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds only when T can take the type held in GH_TypeLib.t_rc_interval. The value is
      ' boxed into an Object first, because VB will not DirectCast a structure straight to an open
      ' generic T.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_interval)) Then
        Dim m As Object = Me.m_value
        target = DirectCast(m, T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "IGH_QuickCast 实现"
    Public ReadOnly Property QC_Type As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.interval
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Delegates to the Interval hash, so two instances with equal endpoints give the same hash.
      Return Me.m_value.GetHashCode
    End Function

    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      Dim result As Double
      ' Distance is the sum of the absolute endpoint differences. For example, [0,10] against
      ' [2,7] gives |2-0| + |7-10| = 5. Any other quick-cast type throws instead of returning a
      ' distance.
      Select Case other.QC_Type
        Case GH_QuickCastType.interval
          Dim num As Double = Math.Abs((other.QC_Interval().T0 - Me.m_value.T0))
          Dim num2 As Double = Math.Abs((other.QC_Interval().T1 - Me.m_value.T1))
          result = num + num2
        Case Else
          Throw New InvalidOperationException("GH_Interval.QC_Distance不能被此类型参数调用，类型为 " & other.GetType.FullName)
      End Select

      Return result
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Items of different quick-cast types are ordered by their type enum. Only intervals reach
      ' the value comparison, so QC_Interval is never called on an unrelated type.
      If (Me.QC_Type <> other.QC_Type) Then
        Return Me.QC_Type.CompareTo(other.QC_Type)
      End If

      Return Me.m_value.CompareTo(other.QC_Interval)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为布尔值")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为System.Drawing.Color")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为复数")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Matrix() As Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Interval不能转换为Rhino.Geometry.Matrix")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为整数型")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为双精度型")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为Rhino.Geometry.Point3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为Rhino.Geometry.Vector3d")
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' Gives the same text as ToString, so text casts and display agree.
      Return GH_Format.FormatInterval(m_value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return Me.m_value
    End Function

#End Region

#Region "IO"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Only the two endpoints are stored, with a as T0 and b as T1. Read relies on this order.
      writer.SetInterval1D("Interval", New GH_IO.Types.GH_Interval1D(m_value.T0, m_value.T1))
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim itv As GH_IO.Types.GH_Interval1D = reader.GetInterval1D("Interval")
      ' Rebuilds the interval from the stored pair, keeping a reversed (decreasing) interval as it
      ' was saved.
      m_value = New Interval(itv.a, itv.b)
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
#End Region

    ''' <summary>
    ''' Edits the owner's m_value directly, so each change here alters the live GH_Interval rather
    ''' than a copy.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)

      Public Sub New(ByVal nValue As GH_Interval)
        MyBase.New(nValue)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          ' Returning True means the grid may send typed text to FromString.
          Return True
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Parses into the owner through the same converter that CastFrom uses.
        Return GH_Convert.ToGHInterval([in], GH_Conversion.Both, Me.Owner)
      End Function


      ''' <summary>
      ''' RefreshProperties.All makes the grid re-read every property after an edit, so Middle and
      ''' Length follow changes to T0.
      ''' </summary>
      <CategoryAttribute("Domain"), DescriptionAttribute("Start of numeric domain"), RefreshPropertiesAttribute(RefreshProperties.All)>
      Public Property T0() As String
        Get
          Return Me.NumberToString(Me.Owner.m_value.T0)
        End Get
        Set(value As String)
          Dim num As Double = Me.StringToNumber(value)
          ' If StringToNumber yields a value that RhinoMath.IsValidDouble rejects, the edit is
          ' dropped and the old endpoint stays.
          If RhinoMath.IsValidDouble(num) Then
            Me.Owner.m_value.T0 = num
          End If
        End Set
      End Property

      <CategoryAttribute("Domain"), DescriptionAttribute("End of numeric domain"), RefreshPropertiesAttribute(RefreshProperties.All)>
      Public Property T1() As String
        Get
          Return Me.NumberToString(Me.Owner.m_value.T1)
        End Get
        Set(value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            Me.Owner.m_value.T1 = num
          End If
        End Set
      End Property

      <CategoryAttribute("Properties"), DescriptionAttribute("Middle of numeric domain")>
      Public ReadOnly Property Middle() As String
        Get
          Return Me.NumberToString(Me.Owner.m_value.Mid)
        End Get
      End Property

      <CategoryAttribute("Properties"), DescriptionAttribute("Length of numeric domain")>
      Public Property Length() As String
        Get
          Return Me.NumberToString(Me.Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim num As Double = Me.StringToNumber(value)
          If RhinoMath.IsValidDouble(num) Then
            ' Keeps T0 fixed and moves T1. For example, [2,5] set to length 10 becomes [2,12]. A
            ' negative length gives a decreasing interval.
            Me.Owner.m_value.T1 = (Me.Owner.m_value.T0 + num)
          End If
        End Set
      End Property

      <CategoryAttribute("Properties"), DescriptionAttribute("Increasing interval bounds")>
      Public Property IsIncreasing As Boolean
        Get
          Return Me.Owner.m_value.IsIncreasing
        End Get
        Set(value As Boolean)
          ' Sorts the endpoints first, then swaps them back when False is requested. For example,
          ' [5,2] set to True gives [2,5], and set to False it stays [5,2].
          Me.Owner.m_value.MakeIncreasing()
          If (value = False) Then
            Me.Owner.m_value.Swap()
          End If
        End Set
      End Property

      <CategoryAttribute("Properties"), DescriptionAttribute("Increasing interval bounds")>
      Public Property IsNormalized As Boolean
        Get
          ' Uses an exact comparison on the signed length T1 - T0. So [3,4] counts as normalized
          ' but [4,3] does not.
          Return (Me.Owner.m_value.Length = 1.0)
        End Get
        Set(value As Boolean)
          ' Setting False changes nothing. Setting True keeps T0 and puts T1 one unit above it.
          If (value = True) Then
            Dim t0 As Double = Me.Owner.m_value.T0
            Me.Owner.m_value = New Interval(t0, (t0 + 1.0))
          End If
        End Set
      End Property
    End Class


  End Class
End Namespace
