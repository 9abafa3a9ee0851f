' Wraps a Rhino numeric interval as Grasshopper data so it can pass between components, be
' compared and sorted through the quick-cast interface, be saved, and be edited in a property
' grid. Conversions in go through GH_Convert. Conversions out reach only the interval type itself
' or its text form, and every other quick-cast target throws. The nested proxy edits the owner's
' stored interval in place, so changes made in the grid show up on the owning instance at once.
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a Grasshopper interval (numeric domain).
  ''' </summary>
  Public Class GH_Interval
    Inherits GH_Goo(Of Rhino.Geometry.Interval)
    Implements IGH_QuickCast

    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Interval is a structure, so this assignment stores an independent copy; the parameterless
    ''' base constructor runs implicitly here.
    ''' </summary>
    Public Sub New(ByVal interval As Rhino.Geometry.Interval)
      m_value = interval
    End Sub
    ''' <summary>
    ''' The other instance's interval is copied by value, so the two instances share no state
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal other As GH_Interval)
      MyBase.New(other.Value)
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateInterval
    End Function
    Public Function DuplicateInterval() As GH_Interval
      Return New GH_Interval(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatIntervalValidity(Me.m_value, "Domain")
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "数字区间"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "区间"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatInterval(m_value)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Strict and lenient conversions are both allowed, and this instance is passed as the target
      ' that receives the result.
      Return GH_Convert.ToGHInterval(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds for the interval type and for any type it can be assigned to, such as Object;
      ' going through Object lets the generic CType compile for an arbitrary T.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_interval)) Then
        Dim obj As Object = m_value
        target = CType(obj, T)
        Return True
      End If
      Return False
    End Function
    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.interval
      End Get
    End Property
    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      Return m_value.GetHashCode
    End Function
    ''' <summary>
    ''' Distance is the sum of the absolute differences of the two starts and of the two ends, e.g.
    ''' [0,10] against [1,8] gives 1 + 2 = 3; only another interval is accepted.
    ''' </summary>
    Public Function QC_Distance(ByVal other As Types.IGH_QuickCast) As Double _
                    Implements Types.IGH_QuickCast.QC_Distance
      Select Case other.QC_Type
        Case GH_QuickCastType.interval
          Dim d0 As Double, d1 As Double
          d0 = Math.Abs(other.QC_Interval.T0 - m_value.T0)
          d1 = Math.Abs(other.QC_Interval.T1 - m_value.T1)
          Return d0 + d1
        Case Else
          Throw New InvalidOperationException("GH_Interval.QC_Distance不能被此类型参数调用，类型为" & other.GetType.FullName)
      End Select
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Values of different quick-cast kinds are ordered by kind first, so sorting a mixed list
      ' groups the kinds before any intervals are compared with each other.
      If (QC_Type <> other.QC_Type) Then
        Return CType(QC_Type, IComparable).CompareTo(other.QC_Type)
      End If
      Return m_value.CompareTo(other.QC_Interval)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为布尔值")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为System.Drawing.Color")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为复数")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Function QC_Matrix() As Rhino.Geometry.Matrix Implements Types.IGH_QuickCast.QC_Matrix
      Throw New InvalidCastException("GH_Interval不能转换为Rhino.Geometry.Matrix")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为整数型")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为双精度型")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为Rhino.Geometry.Point3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("Rhino.Geometry.Interval不能转换为Rhino.Geometry.Vector3d")
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatInterval(Me.m_value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return m_value
    End Function

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Only the two bounds are stored, as one 1D interval item under the key "Interval", with
      ' index 0 giving the start and index 1 the end.
      writer.SetInterval1D("Interval", New GH_IO.Types.GH_Interval1D(m_value(0), m_value(1)))
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    ''' <summary>
    ''' Property-grid view of a GH_Interval; its setters assign directly into the owner's interval
    ''' field, which changes the stored structure itself rather than a copy.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)
      ''' <summary>
      ''' Returning True lets the grid accept typed text, which FromString parses with the same
      ''' converter that CastFrom uses.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return (True)
        End Get
      End Property
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return GH_Convert.ToGHInterval([in], GH_Conversion.Both, Owner)
      End Function
      Sub New(ByVal nValue As GH_Interval)
        MyBase.New(nValue)
      End Sub
      ''' <summary>
      ''' RefreshProperties.All makes the grid reread Middle, Length and the other values after the
      ''' start changes.
      ''' </summary>
      <Description("Start of numeric domain"), Category("Domain"), RefreshProperties(RefreshProperties.All)> _
      Public Property T0() As String
        Get
          Return NumberToString(Owner.m_value.T0)
        End Get
        Set(ByVal value As String)
          ' Text that does not parse to a valid double is ignored, and the bound keeps its old
          ' value.
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.T0 = d
          End If
        End Set
      End Property
      <Description("End of numeric domain"), Category("Domain"), RefreshProperties(RefreshProperties.All)> _
      Public Property T1() As String
        Get
          Return NumberToString(Owner.m_value.T1)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.T1 = d
          End If
        End Set
      End Property

      <Description("Middle of numeric domain"), Category("Properties")> _
      Public ReadOnly Property Middle() As String
        Get
          Return NumberToString(Owner.m_value.Mid)
        End Get
      End Property
      <Description("Length of numeric domain"), Category("Properties")> _
      Public Property Length() As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          ' The start stays fixed and the end moves, e.g. T0 = 2 with a length of 5 gives T1 = 7;
          ' a negative length gives a decreasing interval.
          Dim d As Double = StringToNumber(value)
          If RhinoMath.IsValidDouble(d) Then
            Owner.m_value.T1 = Owner.m_value.T0 + d
          End If
        End Set
      End Property
      <Description("Increasing interval bounds"), Category("Properties")> _
      Public Property IsIncreasing() As Boolean
        Get
          Return Owner.m_value.IsIncreasing
        End Get
        Set(ByVal value As Boolean)
          ' The bounds are first put in ascending order and then swapped back if a decreasing
          ' interval was asked for, e.g. [5,2] set to True becomes [2,5] and set to False stays
          ' [5,2].
          Owner.m_value.MakeIncreasing()
          If (Not value) Then
            Owner.m_value.Swap()
          End If
        End Set
      End Property
      <Description("Increasing interval bounds"), Category("Properties")> _
      Public ReadOnly Property IsNormalized() As Boolean
        Get
          ' True only when the length is exactly 1, with no tolerance; the position does not
          ' matter, so [3,4] counts as well as [0,1], while [1,0] has length -1 and does not.
          Return Owner.m_value.Length = 1
        End Get
      End Property
    End Class
  End Class
End Namespace
