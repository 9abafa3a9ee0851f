' Exposes an Interval to a property grid as editable A and B rows plus read-only Length and
' Increasing rows. The wrapper keeps its own copy of the interval, since Interval is a structure;
' each setter changes that copy and then passes the wrapper and the new interval to the delegate,
' and the owner can also read the result through InternalInterval. The type converter makes the
' grid show the whole thing as one expandable row labeled Domain.
Imports Rhino.Geometry
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Utility

  <TypeConverter(GetType(GH_Interval_Wrapper_TypeConverter))> _
  <Description("Domain")> _
  Public Class GH_Interval_Wrapper

#Region "Members"

    Private m_delegate As GH_IntervalWrapperDelegate
    Private m_interval As Interval

#End Region

#Region "Construction"

    ''' <summary>
    ''' ByRef is only read: the field takes a copy, so the caller's variable does not see later
    ''' edits.
    ''' </summary>
    Public Sub New(ByRef interval As Interval, ByVal wrapperdelegate As GH_IntervalWrapperDelegate)
      m_delegate = wrapperdelegate
      m_interval = interval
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
      m_delegate(Me, m_interval)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' RefreshProperties.All makes the grid reread every row after an edit, so Length and
    ''' Increasing follow changes to A and B.
    ''' </summary>
    <Description("Start of domain")> _
    <Category("Domain")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property A() As Double
      Get
        ' Rounded to 12 decimals only for display; the stored end keeps full precision.
        Return Math.Round(m_interval.T0, 12)
      End Get
      Set(ByVal t0 As Double)
        m_interval.T0 = t0
        OnChanged()
      End Set
    End Property

    <Description("End of domain")> _
    <Category("Domain")> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property B() As Double
      Get
        Return Math.Round(m_interval.T1, 12)
      End Get
      Set(ByVal t1 As Double)
        m_interval.T1 = t1
        OnChanged()
      End Set
    End Property

    <Description("Length (size) of domain")> _
    <Category("Properties")> _
    Public ReadOnly Property Length() As String
      Get
        If Not m_interval.IsValid Then
          Return "Invalid"
        End If
        ' The length is signed, so A=5 and B=2 shows -3 while Increasing shows No.
        Return String.Format("{0}", Math.Round(m_interval.Length, 12))
      End Get
    End Property

    <Description("True if domain is increasing")> _
    <Category("Properties")> _
    Public ReadOnly Property Increasing() As String
      Get
        If m_interval.IsIncreasing Then
          Return "Yes"
        Else
          Return "No"
        End If
      End Get
    End Property

#End Region

#Region "Methods"

    Public Function InternalInterval() As Interval
      Return m_interval
    End Function

#End Region

  End Class
  Public Class GH_Interval_Wrapper_TypeConverter
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' No conversion from text is offered, so the row is edited only through its sub-properties;
    ''' ConvertTo gives the fixed label whatever the value or destination type.
    ''' </summary>
    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
      Return False
    End Function
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
      Return "Domain"
    End Function
    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
      Return False
    End Function

  End Class
End Namespace
