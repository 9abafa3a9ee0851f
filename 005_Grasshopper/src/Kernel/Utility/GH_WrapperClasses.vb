' Wraps an On3dVector or OnInterval so a property grid can show and edit it. Each numeric
' component is a Double property rounded to 12 decimals on read, and read-only string properties
' report length and state. Setters change the held object through its Set method and then call
' OnChanged from the base class, which the second constructor can give a change delegate. When the
' held object is Nothing, getters return NaN or a placeholder text, and the first setter creates a
' zeroed object. The type converters show each wrapper as a fixed label that expands to its
' properties and cannot be typed in as text.
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Utility
  <System.ComponentModel.Description("3D Vector"), Global.System.ComponentModel.TypeConverter(GetType(GH_On3dVector_Wrapper_TypeConverter))> _
  Public Class GH_On3dVector_Wrapper : Inherits GH_WrapperBase

    ''' <summary>
    ''' Held vector; it may be Nothing, in which case getters return NaN or "No vector" and any
    ''' setter first puts a zero vector in its place.
    ''' </summary>
    Protected m_vector As On3dVector

    Public Sub New(ByRef vec As On3dVector)
      m_vector = vec
    End Sub
    Public Sub New(ByRef vec As On3dVector, ByVal wrapperdelegate As GH_WrapperChanged)
      MyBase.New(wrapperdelegate)
      m_vector = vec
    End Sub
    <System.ComponentModel.Category("Components"), _
    System.ComponentModel.Description("X-component of vector"), _
    System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    Public Property X() As Double
      Get
        If m_vector Is Nothing Then Return Double.NaN
        ' Rounding to 12 decimals hides floating noise in the grid, e.g. a stored
        ' 0.30000000000000004 reads as 0.3.
        Return Math.Round(m_vector.x, 12)
      End Get
      Set(ByVal value As Double)
        ' With no vector held, setting X to 5 gives the vector (5, 0, 0).
        If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
        ' The current y and z are passed back unchanged, so only x moves.
        m_vector.Set(value, m_vector.y, m_vector.z)
        OnChanged()
      End Set
    End Property
    <System.ComponentModel.Category("Components"), _
    System.ComponentModel.Description("Y-component of vector"), _
    System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    Public Property Y() As Double
      Get
        If m_vector Is Nothing Then Return Double.NaN
        Return Math.Round(m_vector.y, 12)
      End Get
      Set(ByVal value As Double)
        If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
        m_vector.Set(m_vector.x, value, m_vector.z)
        OnChanged()
      End Set
    End Property
    <System.ComponentModel.Category("Components"), _
     System.ComponentModel.Description("Z-component of vector"), _
     System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    Public Property Z() As Double
      Get
        If m_vector Is Nothing Then Return Double.NaN
        Return Math.Round(m_vector.z, 12)
      End Get
      Set(ByVal value As Double)
        If m_vector Is Nothing Then m_vector = New On3dVector(0, 0, 0)
        m_vector.Set(m_vector.x, m_vector.y, value)
        OnChanged()
      End Set
    End Property
    <System.ComponentModel.Description("Magnitude (length) of vector"), _
      System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property Length() As String
      Get
        If m_vector Is Nothing Then Return String.Format("{0}", Double.NaN)
        ' Returned as text so the unit symbol can follow the number, e.g. a length of 5 is shown
        ' as 5 followed by the current unit symbol.
        Return String.Format("{0}{1}", Math.Round(m_vector.Length, 12), GH_Format.RhinoUnitSymbol)
      End Get
    End Property
    <System.ComponentModel.Category("Properties"), _
    System.ComponentModel.Description("True if a vector is dangerously short")> _
    Public ReadOnly Property Tiny() As String
      Get
        If m_vector Is Nothing Then Return "No vector"
        ' Text rather than Boolean, so the missing-vector case fits in the same field.
        If m_vector.IsTiny Then Return "Yes" Else Return "No"
      End Get
    End Property
    Public Function InternalVector() As On3dVector
      Return m_vector
    End Function
  End Class
  ''' <summary>
  ''' ConvertTo gives "3D Vector" for any destination type, and the grid shows it as the collapsed
  ''' row; the expandable base exposes X, Y and Z beneath it, and refusing conversion from text
  ''' keeps the row itself from being edited.
  ''' </summary>
  Public Class GH_On3dVector_Wrapper_TypeConverter : Inherits System.ComponentModel.ExpandableObjectConverter
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
      Return False
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
      Return "3D Vector"
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
      Return False
    End Function
  End Class
  <System.ComponentModel.Description("Interval"), Global.System.ComponentModel.TypeConverter(GetType(GH_OnInterval_Wrapper_TypeConverter))> _
  Public Class GH_OnInterval_Wrapper : Inherits GH_WrapperBase
    ''' <summary>
    ''' Held interval, with m_t(0) as start and m_t(1) as end; Nothing is handled the same way as a
    ''' missing vector.
    ''' </summary>
    Protected m_interval As OnInterval
    Public Sub New(ByRef interval As OnInterval)
      m_interval = interval
    End Sub
    Public Sub New(ByRef interval As OnInterval, ByVal wrapperdelegate As GH_WrapperChanged)
      MyBase.New(wrapperdelegate)
      m_interval = interval
    End Sub
    <System.ComponentModel.Category("Domain"), _
    System.ComponentModel.Description("Start of interval"), _
    System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    Public Property A() As Double
      Get
        If m_interval Is Nothing Then Return Double.NaN
        Return Math.Round(m_interval.m_t(0), 12)
      End Get
      Set(ByVal value As Double)
        If m_interval Is Nothing Then m_interval = New OnInterval(0, 0)
        ' Only the start changes and the end is kept; A can be set above B, which turns the
        ' interval decreasing, as the Decreasing property then reports.
        m_interval.Set(value, m_interval.m_t(1))
        OnChanged()
      End Set
    End Property
    <System.ComponentModel.Category("Domain"), _
    System.ComponentModel.Description("End of interval"), _
    System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
    Public Property B() As Double
      Get
        If m_interval Is Nothing Then Return Double.NaN
        Return Math.Round(m_interval.m_t(1), 12)
      End Get
      Set(ByVal value As Double)
        ' With no interval held, setting B to 3 gives [0, 3].
        If m_interval Is Nothing Then m_interval = New OnInterval(0, 0)
        m_interval.Set(m_interval.m_t(0), value)
        OnChanged()
      End Set
    End Property
    <System.ComponentModel.Description("Length (size) of interval"), _
     System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property Length() As String
      Get
        If m_interval Is Nothing Then Return String.Format("{0}", Double.NaN)
        ' Unlike the vector length, no unit symbol is appended.
        Return String.Format("{0}", Math.Round(m_interval.Length, 12))
      End Get
    End Property
    <System.ComponentModel.Description("True if interval is decreasing"), _
     System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property Decreasing() As String
      Get
        If m_interval Is Nothing Then Return "No interval"
        If m_interval.IsDecreasing Then Return "Yes" Else Return "No"
      End Get
    End Property
    <System.ComponentModel.Description("True if an interval is empty (unset)"), _
      System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property Empty() As String
      Get
        If m_interval Is Nothing Then Return "No interval"
        If m_interval.IsEmptySet Then Return "Yes" Else Return "No"
      End Get
    End Property
    <System.ComponentModel.Description("True if an interval is dangerously small"), _
      System.ComponentModel.Category("Properties")> _
    Public ReadOnly Property Tiny() As String
      Get
        If m_interval Is Nothing Then Return "No interval"
        ' Math.Abs makes the test apply to decreasing intervals too, whose OnInterval length is
        ' negative.
        If Math.Abs(m_interval.Length) < OnUtil.On_ZERO_TOLERANCE Then Return "Yes" Else Return "No"
      End Get
    End Property

    Public Function InternalInterval() As OnInterval
      Return m_interval
    End Function
  End Class
  ''' <summary>
  ''' Shows the interval as the fixed label "Domain" that expands to its properties and cannot be
  ''' typed in as text.
  ''' </summary>
  Public Class GH_OnInterval_Wrapper_TypeConverter : Inherits System.ComponentModel.ExpandableObjectConverter
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
      Return False
    End Function
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
      Return "Domain"
    End Function
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
      Return False
    End Function
  End Class
End Namespace
