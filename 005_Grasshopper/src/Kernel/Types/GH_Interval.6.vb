' Wraps a Rhino Interval as a Grasshopper value with the display name "Domain". It supports
' conversion through GH_Convert, generic casting, and the quick-cast interface, where only the
' text and interval forms succeed and every other form throws. Write stores both ends of the
' interval. A private proxy lets property editors read and change the interval through
' string-typed properties that act directly on the owner's m_value.
Imports System
Imports Rhino.Geometry
Imports System.ComponentModel

Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types
  Public Class GH_Interval
    Inherits GH_Goo(Of Interval)
    Implements IGH_QuickCast

#Region " Con/Destructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal interval As Interval)
      m_value = interval
    End Sub

    ''' <summary>
    ''' Builds the copy through the base constructor from other.Value; DuplicateInterval and
    ''' Duplicate depend on this.
    ''' </summary>
    Public Sub New(ByVal other As GH_Interval)
      MyBase.New(other.Value)
    End Sub
#End Region

#Region " IGH_Goo overrides "

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInterval()
    End Function

    Public Function DuplicateInterval() As GH_Interval
      Return New GH_Interval(Me)
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Numeric domain (interval)"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Domain"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatInterval(m_value)
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' Conversion with GH_Conversion.Both is delegated to GH_Convert, which writes the result
      ' into this instance.
      Return GH_Convert.ToGHInterval(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds whenever T can hold the type in GH_TypeLib.t_rc_interval, including T = Object.
      ' The value is boxed first so the generic CType is allowed.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_interval) Then
        Dim v As Object = Me.m_value
        target = CType(v, T)
        Return True
      End If
      Return False
    End Function

    '''<Summary>
    ''' Implement the IGH_QuickCast interface
    '''</Summary>
    ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.interval
      End Get
    End Property

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      ' Ordering uses the other item's QC_Interval, so the other item must be able to produce an
      ' interval.
      Return m_value.CompareTo(other.QC_Interval())
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Booleans, colours, complex numbers, integers, numbers, points and vectors all throw; only
      ' QC_Text and QC_Interval return values.
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Boolean")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to System.Drawing.Color")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Complex() As Complex Implements IGH_QuickCast.QC_Complex
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Complex")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Integer")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Double")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Point3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Vec() As Vector3d Implements IGH_QuickCast.QC_Vec
      Throw New InvalidCastException("Rhino.Geometry.Interval cannot be cast to Rhino.Geometry.Vector3d")
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      ' Uses the same formatting as ToString.
      Return GH_Format.FormatInterval(m_value)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QC_Interval() As Interval Implements IGH_QuickCast.QC_Interval
      Return m_value
    End Function


    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Saves T0 and T1, read through the interval's index 0 and 1, as a single 1D interval under
      ' the key "Interval".
      writer.SetInterval1D("Interval", (New GH_Interval1D(m_value(0), m_value(1))))
      Return True
    End Function

#End Region

#Region " proxy "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Exposes the owner's interval to property grids as strings. Every setter changes
    ''' m_owner.m_value directly.
    ''' </summary>
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Interval)

      Public Sub New(ByVal nValue As GH_Interval)
        MyBase.New(nValue)
      End Sub

      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return True
        End Get
      End Property

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        ' Parses text into the owner through the same GH_Convert path that CastFrom uses.
        Return GH_Convert.ToGHInterval([in], GH_Conversion.Both, Me.m_owner)
      End Function

      <RefreshProperties(RefreshProperties.All), Category("Domain"), Description("Start of numeric domain")>
      Public Property T0() As String
        Get
          Return NumberToString(Me.m_owner.m_value.T0)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          ' Text that does not give a valid double is ignored, and the interval stays unchanged.
          If Not Rhino.RhinoMath.IsValidDouble(d) Then Return
          Me.m_owner.m_value.T0 = d
        End Set
      End Property
      <RefreshProperties(RefreshProperties.All), Category("Domain"), Description("End of numeric domain")>
      Public Property T1() As String
        Get
          Return NumberToString(Me.m_owner.m_value.T1)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If Not Rhino.RhinoMath.IsValidDouble(d) Then Return
          Me.m_owner.m_value.T1 = d
        End Set
      End Property

      <Category("Properties"), Description("Middle of numeric domain")>
      Public ReadOnly Property Middle() As String
        Get
          Return NumberToString(Me.m_owner.m_value.Mid)
        End Get
      End Property
      <Category("Properties"), Description("Length of numeric domain")>
      Public Property Length() As String
        Get
          Return NumberToString(Me.m_owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim d As Double = StringToNumber(value)
          If Not Rhino.RhinoMath.IsValidDouble(d) Then Return
          ' Keeps T0 and moves T1; for example, T0 = 2 with length 3 gives T1 = 5, and a negative
          ' length makes the interval decreasing.
          Me.m_owner.m_value.T1 = Me.m_owner.m_value.T0 + d
        End Set
      End Property
      <Category("Properties"), Description("Increasing interval bounds")>
      Public Property IsIncreasing() As Boolean
        Get
          Return Me.m_owner.m_value.IsIncreasing
        End Get
        Set(ByVal value As Boolean)
          ' The interval is made increasing first, then swapped if decreasing is wanted. So [5,2]
          ' set to True becomes [2,5], and set to False it returns to [5,2].
          Me.m_owner.m_value.MakeIncreasing()
          If Not value Then Me.m_owner.m_value.Swap()
        End Set
      End Property
      <Category("Properties"), Description("Increasing interval bounds")>
      Public ReadOnly Property IsNormalized() As Boolean
        Get
          ' Uses an exact comparison with no tolerance, so [0,1] counts as normalized but a length
          ' of 0.9999999 does not.
          Return (Me.m_owner.m_value.Length = 1.0)
        End Get
      End Property
    End Class
#End Region

  End Class

End Namespace
