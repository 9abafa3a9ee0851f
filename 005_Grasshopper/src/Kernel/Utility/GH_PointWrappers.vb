' Exposes a Point3d to a property grid as editable X, Y and Z rows. The wrapper keeps its own copy
' of the point, since Point3d is a structure; each setter changes that copy and passes the wrapper
' and the new point to the delegate, and InternalPoint returns the current copy. The type
' converter shows it as an expandable row labeled 3D Point that cannot be typed into.
Imports Rhino.Geometry
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Utility

  <TypeConverter(GetType(GH_Point3d_Wrapper_TypeConverter))> _
  <Description("3D Point")> _
  Public Class GH_Point3d_Wrapper

#Region "members"

    Private m_delegate As GH_Point3dWrapperDelegate
    Private m_point As Point3d

#End Region

#Region "Construction"

    ''' <summary>
    ''' ByRef is only read; later edits reach the owner through the delegate, not through the
    ''' caller's variable.
    ''' </summary>
    Public Sub New(ByRef pt As Point3d, ByVal wrapperdelegate As GH_Point3dWrapperDelegate)
      m_delegate = wrapperdelegate
      m_point = pt
    End Sub

#End Region

#Region "Callbacks"

    ''' <summary>
    ''' With no delegate, edits stay inside the wrapper.
    ''' </summary>
    Private Sub OnChanged()
      If (m_delegate Is Nothing) Then
        Return
      End If
      m_delegate(Me, m_point)
    End Sub

#End Region


#Region "Properties"

    ''' <summary>
    ''' RefreshProperties.All makes the grid reread every row after an edit.
    ''' </summary>
    <Description("X-coordinate of point")> _
    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property X() As Double
      Get
        ' Rounded to 12 decimals only for display; the stored coordinate keeps full precision.
        Return Math.Round(m_point.X, 12)
      End Get
      Set(ByVal d_x As Double)
        m_point.X = d_x
        OnChanged()
      End Set
    End Property

    <Description("Y-coordinate of point")> _
    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property Y() As Double
      Get
        Return Math.Round(m_point.Y, 12)
      End Get
      Set(ByVal d_y As Double)
        m_point.Y = d_y
        OnChanged()
      End Set
    End Property

    <Description("Z-coordinate of point")> _
    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property Z() As Double
      Get
        Return Math.Round(m_point.Z, 12)
      End Get
      Set(ByVal d_z As Double)
        m_point.Z = d_z
        OnChanged()
      End Set
    End Property

#End Region

#Region "methods"

    Public Function InternalPoint() As Point3d
      Return m_point
    End Function

#End Region

  End Class
  Public Class GH_Point3d_Wrapper_TypeConverter
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Refusing conversions keeps the row from being edited as text; ConvertTo returns the fixed
    ''' label whatever the value.
    ''' </summary>
    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
      Return False
    End Function
    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
      Return False
    End Function
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
      Return "3D Point"
    End Function

  End Class
End Namespace
