' Generic base for a value proxy: a typed value, a proxy name and an optional user-entered string,
' exposed untyped through IGH_ValueProxy. Subclasses supply Duplicate_T and may override parsing
' and validity; the base parses nothing.
Imports System.ComponentModel

Namespace Grasshopper.Kernel
  Public MustInherit Class GH_ValueProxy(Of T)
    Implements IGH_ValueProxy

    ''' <summary>
    ''' Nothing here sets this, so IsValid stays False unless a subclass sets it or overrides
    ''' IsValid.
    ''' </summary>
    Protected m_Valid As Boolean = False
    Protected m_Value As T

    Protected m_UserString As String

    Protected m_Name As String
    Protected m_IsStringProxy As Boolean

    Public MustOverride Function Duplicate_T() As GH_ValueProxy(Of T)

    Protected Sub New(ByVal nValue As T, ByVal nProxyName As String, ByVal bIsStringProxy As Boolean)
      m_Value = nValue
      m_Name = nProxyName
      m_IsStringProxy = bIsStringProxy
    End Sub

    <Browsable(False)>
    Public Property UserString As String Implements IGH_ValueProxy.UserString
      Get
        ' A null or empty user string falls back to the formatted value.
        Return If(String.IsNullOrEmpty(Me.m_UserString),
                  Me.ToString,
                  Me.m_UserString)
      End Get
      Set(ByVal value As String)
        Me.m_UserString = value
      End Set
    End Property

    Public Overrides Function ToString() As String Implements IGH_ValueProxy.ToString
      ' String.Format renders a null value as an empty string.
      Return [String].Format("{0}", Me.m_Value)
    End Function

    ''' <summary>
    ''' The base cannot parse and always reports failure. IsParsable only echoes the constructor
    ''' flag and does not reflect this.
    ''' </summary>
    Public Overridable Function FromString(ByVal [in] As String) As Boolean Implements IGH_ValueProxy.FromString
      Return False
    End Function

    Public Overridable Function MutateString(ByVal [in] As String) As String Implements IGH_ValueProxy.MutateString
      Return [in]
    End Function

    <Browsable(False)>
    Public Property Value() As T
      Get
        Return m_Value
      End Get
      Set(ByVal nValue As T)
        m_Value = nValue
      End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property ProxyName As String Implements IGH_ValueProxy.ProxyName
      Get
        Return m_Name
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property ProxyValue As Object Implements IGH_ValueProxy.ProxyValue
      Get
        Return m_Value
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property ProxyType As Type Implements IGH_ValueProxy.ProxyType
      Get
        Return GetType(T)
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsParsable As Boolean Implements IGH_ValueProxy.IsParsable
      Get
        Return m_IsStringProxy
      End Get
    End Property

    Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_ValueProxy.IsValid
      Get
        Return m_Valid
      End Get
    End Property

    ''' <summary>
    ''' Routes the untyped interface call to the subclass's typed copy.
    ''' </summary>
    Public Function Duplicate() As IGH_ValueProxy Implements IGH_ValueProxy.Duplicate
      Return Duplicate_T()
    End Function
  End Class

End Namespace
