' Wraps one value of type T so that callers holding only the IEH_ValueProxy interface can read it,
' name it and show it as text. The value is available typed through Value and boxed through
' ProxyValue, and ProxyType reports T. The text shown to the user comes from UserString, which
' falls back to ToString and so to the formatted value. By default FromString parses nothing and
' MutateString returns its input unchanged. Subclasses override these two and supply Duplicate_T,
' which Duplicate forwards to so interface callers get a copy.
Imports System

Namespace Grasshopper.Kernel
    Public MustInherit Class EH_ValueProxy(Of T)
        Implements IEH_ValueProxy

        Protected m_Valid As Boolean = False
        Protected m_Value As T
        Protected m_UserString As String
        Protected m_Name As String
        Protected m_IsStringProxy As Boolean

        ''' <summary>
        ''' Each subclass returns a copy of its own concrete type here, and the untyped Duplicate
        ''' returns whatever this gives.
        ''' </summary>
        Public MustOverride Function Duplicate_T() As EH_ValueProxy(Of T)

        Protected Sub New(ByVal nValue As T, ByVal nProxyName As String, ByVal bIsStringProxy As Boolean)
            m_Value = nValue
            m_Name = nProxyName
            m_IsStringProxy = bIsStringProxy
        End Sub

        <System.ComponentModel.Browsable(False)> Public Property UserString() As String Implements IEH_ValueProxy.UserString
            Get
                ' Setting UserString to Nothing or an empty string makes the getter show the
                ' formatted value again, so the getter never returns an empty string on its own
                ' account.
                If String.IsNullOrEmpty(m_UserString) Then Return Me.ToString()
                Return m_UserString
            End Get
            Set(ByVal value As String)
                m_UserString = value
            End Set
        End Property

        Public Overrides Function ToString() As String Implements IEH_ValueProxy.ToString
            ' Formatting through "{0}" gives an empty string when m_Value is Nothing, where
            ' calling m_Value.ToString would throw.
            Return String.Format("{0}", m_Value)
        End Function

        ''' <summary>
        ''' The base class reports failure and leaves m_Value unchanged, so a subclass that accepts
        ''' text must override this.
        ''' </summary>
        Public Overridable Function FromString(ByVal [in] As String) As Boolean Implements IEH_ValueProxy.FromString
            Return False
        End Function

        Public Overridable Function MutateString(ByVal [in] As String) As String Implements IEH_ValueProxy.MutateString
            Return [in]
        End Function

        <System.ComponentModel.Browsable(False)> Public Property Value() As T
            Set(ByVal value As T)
                m_Value = value
            End Set
            Get
                Return m_Value
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public ReadOnly Property ProxyName() As String Implements IEH_ValueProxy.ProxyName
            Get
                Return m_Name
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public ReadOnly Property ProxyValue() As Object Implements IEH_ValueProxy.ProxyValue
            Get
                ' Value types come back boxed, so callers get an Object without needing to know T.
                Return m_Value
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public ReadOnly Property ProxyType() As Type Implements IEH_ValueProxy.ProxyType
            Get
                ' This reports the type parameter, not the runtime type of the stored value, so
                ' with T = Object the result is always Object.
                Return GetType(T)
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsParsable() As Boolean Implements IEH_ValueProxy.IsParsable
            Get
                ' This only echoes the flag given to the constructor and does not check whether
                ' FromString is overridden.
                Return m_IsStringProxy
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid() As Boolean Implements IEH_ValueProxy.IsValid
            Get
                Return m_Valid
            End Get
        End Property

        Public Function Duplicate() As IEH_ValueProxy Implements IEH_ValueProxy.Duplicate
            Return Duplicate_T()
        End Function

    End Class

End Namespace
