' Exposes a 3D point to a property grid as three editable coordinates. The setters change the
' wrapped point object in place and then call OnChanged, which passes the wrapper to the optional
' change delegate given at construction, so any holder of the same point and delegate sees each
' edit. The type converter makes the grid show a fixed label that expands into the X, Y and Z
' rows.
Imports System.ComponentModel
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Utility

  Public MustInherit Class GH_WrapperBase

    ''' <summary>
    ''' This delegate is optional; when it is Nothing, OnChanged does nothing.
    ''' </summary>
    Private m_event As GH_WrapperChanged

    Protected Sub New()
    End Sub
    Protected Sub New(ByVal wrapper_delegate As GH_WrapperChanged)
      m_event = wrapper_delegate
    End Sub

    Protected Sub OnChanged()
      If m_event Is Nothing Then Exit Sub
      m_event.Invoke(Me)
    End Sub

  End Class

  <TypeConverter(GetType(GH_On3dPoint_Wrapper_TypeConverter))> _
  <Description("3D Point")> _
  Public Class GH_On3dPoint_Wrapper : Inherits GH_WrapperBase

    Protected m_point As On3dPoint

    Public Sub New(ByRef pt As On3dPoint)
      m_point = pt
    End Sub
    Public Sub New(ByRef pt As On3dPoint, ByVal wrapperdelegate As GH_WrapperChanged)
      MyBase.New(wrapperdelegate)
      m_point = pt
    End Sub

    ''' <summary>
    ''' RefreshProperties.All makes the grid re-read every property after this one changes.
    ''' </summary>
    <RefreshProperties(RefreshProperties.All)> _
    <Category("Coordinates")> _
    <Description("X-coordinate of point")> _
    Public Property X() As Double
      Get
        ' Without a point every coordinate reads as NaN. Values are rounded to 12 decimals, so
        ' 0.30000000000000004 is shown as 0.3.
        If m_point Is Nothing Then Return Double.NaN
        Return Math.Round(m_point.x, 12)
      End Get
      Set(ByVal value As Double)
        ' Setting any coordinate first creates a point at the origin if none exists, then replaces
        ' only that coordinate and keeps the other two.
        If m_point Is Nothing Then m_point = New On3dPoint(0.0, 0.0, 0.0)
        Dim px As Double = value
        Dim py As Double = m_point.y
        Dim pz As Double = m_point.z
        m_point.Set(px, py, pz)
        OnChanged()
      End Set
    End Property

    <Description("Y-coordinate of point")> _
    <RefreshProperties(RefreshProperties.All)> _
    <Category("Coordinates")> _
    Public Property Y() As Double
      Get
        If m_point Is Nothing Then Return Double.NaN
        Return Math.Round(m_point.y, 12)
      End Get
      Set(ByVal value As Double)
        If m_point Is Nothing Then m_point = New On3dPoint(0.0, 0.0, 0.0)
        Dim px As Double = m_point.x
        Dim py As Double = value
        Dim pz As Double = m_point.z
        m_point.Set(px, py, pz)
        OnChanged()
      End Set
    End Property

    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    <Description("Z-coordinate of point")> _
    Public Property Z() As Double
      Get
        If m_point Is Nothing Then Return Double.NaN
        Return Math.Round(m_point.z, 12)
      End Get
      Set(ByVal value As Double)
        If m_point Is Nothing Then m_point = New On3dPoint(0.0, 0.0, 0.0)
        Dim px As Double = m_point.x
        Dim py As Double = m_point.y
        Dim pz As Double = value
        m_point.Set(px, py, pz)
        OnChanged()
      End Set
    End Property

    Public Function InternalPoint() As On3dPoint
      Return m_point
    End Function

  End Class

  Public Class GH_On3dPoint_Wrapper_TypeConverter : Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Returning False means the collapsed row cannot be typed into as text, so editing happens
    ''' through the expanded coordinate rows.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
      Return False
    End Function
    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
      Return False
    End Function
    ''' <summary>
    ''' Ignores the value and the destination type and always returns the same label.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
      Return "3D Point"
    End Function

  End Class

End Namespace
