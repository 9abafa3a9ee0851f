' Exposes the U and V ratios of a surface point reference to a property grid. Unlike the point and
' vector wrappers, it keeps a reference to the caller's GH_PointRefData object, so setters change
' that object directly and then report the wrapper and reference to the delegate. When no
' reference exists, the getters show NaN and the first setter creates one. The type converter
' shows it as an expandable row labeled Surface Reference.
Imports System.ComponentModel

Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Utility

  <TypeConverter(GetType(GH_PointRefUV_Wrapper_TypeConverter))> _
  <Description("UV Reference")> _
  Public Class GH_PointRefUV_Wrapper

#Region "members"

    Private m_delegate As GH_PointRefUVWrapperDelegate
    Private m_ref As GH_PointRefData

#End Region

#Region "Construction"

    ''' <summary>
    ''' The field shares the caller's object; ByRef itself is only read, so a reference created
    ''' later does not reach the caller's variable.
    ''' </summary>
    Public Sub New(ByRef ref As GH_PointRefData, ByVal wrapperdelegate As GH_PointRefUVWrapperDelegate)
      m_delegate = wrapperdelegate
      m_ref = ref
    End Sub

#End Region

#Region "Callbacks"

    Private Sub OnChanged()
      If (m_delegate Is Nothing) Then
        Return
      End If
      m_delegate(Me, m_ref)
    End Sub

#End Region

#Region "Properties"

    <Description("Surface U domain ratio")> _
    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property U() As Double
      Get
        ' NaN marks an absent reference, so the grid shows a value instead of failing.
        If (m_ref Is Nothing) Then
          Return Double.NaN
        End If
        Return Math.Round(m_ref.m_RefParam(0), 12)
      End Get
      Set(ByVal value As Double)
        ' With no reference yet, a surface-parameter reference is created with both ratios 0 and
        ' index -1, then only U is set; setting U to 0.3 first leaves V at 0. The new object
        ' reaches the owner only through the delegate or InternalRefence.
        If (m_ref Is Nothing) Then
          m_ref = New GH_PointRefData()
          m_ref.m_RefType = GH_PointRefType.srf_param
          m_ref.m_RefParam(0) = 0.0
          m_ref.m_RefParam(1) = 0.0
          m_ref.m_RefIndex = -1
        End If
        m_ref.m_RefParam(0) = value
        OnChanged()
      End Set
    End Property

    <Description("Surface V domain ratio")> _
    <Category("Coordinates")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property V() As Double
      Get
        If (m_ref Is Nothing) Then
          Return Double.NaN
        End If
        Return Math.Round(m_ref.m_RefParam(1), 12)
      End Get
      Set(ByVal value As Double)
        ' Same creation as in U; afterwards only the second parameter is set.
        If (m_ref Is Nothing) Then
          m_ref = New GH_PointRefData()
          m_ref.m_RefType = GH_PointRefType.srf_param
          m_ref.m_RefParam(0) = 0.0
          m_ref.m_RefParam(1) = 0.0
          m_ref.m_RefIndex = -1
        End If
        m_ref.m_RefParam(1) = value
        OnChanged()
      End Set
    End Property

#End Region

#Region "Methods"

    Public Function InternalRefence() As GH_PointRefData
      Return m_ref
    End Function

#End Region

  End Class
  Public Class GH_PointRefUV_Wrapper_TypeConverter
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
      Return "Surface Reference"
    End Function

  End Class
End Namespace
