' Provides a generic base for proxies that stand in for a goo value. The protected constructor
' stores the owner. The public members then either forward to that owner (validity, type name,
' description, formatting) or supply defaults that derived proxies override. All display text
' flows through FormatInstance, which both ToString and an unset UserString return, so overriding
' that one method changes all three.
Imports System.ComponentModel
Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' Serve as a proxy object for most data types. This can be used "as is", of derived upon.
    ''' </summary>
    Public MustInherit Class GH_GooProxy(Of T As IGH_Goo)
        Implements IGH_GooProxy

        ''' <summary>
        ''' Set once in the constructor and never reassigned. FormatInstance, Valid, TypeName and
        ''' TypeDescription dereference it, so they need a non-null owner.
        ''' </summary>
        Private m_owner As T = Nothing
        ''' <summary>
        ''' Nothing means no user text has been given, in which case UserString falls back to the
        ''' formatted owner.
        ''' </summary>
        Private m_userstring As String = Nothing

        ''' <summary>
        ''' Creates a new proxy.
        ''' </summary>
        ''' <param name="owner">Owner of the proxy.</param>
        Protected Sub New(ByVal owner As T)
            ' A null owner is reported through Tracing.Assert, but the assignment below still runs
            ' if that call returns.
            If (owner Is Nothing) Then
                Tracing.Assert(New System.Guid("{F69AB664-14C5-4f61-A85E-B2E30792269B}"), _
                    "Proxy cannot be instantiated with a null reference.")
            End If
            m_owner = owner
        End Sub

        ''' <summary>
        ''' Does nothing by default; derived proxies may override it.
        ''' </summary>
        Public Overridable Sub Construct() Implements IGH_GooProxy.Construct
        End Sub

        ''' <summary>
        ''' Hidden from the property grid, as are Owner, IsParsable and UserString.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ProxyOwner() As IGH_Goo Implements IGH_GooProxy.ProxyOwner
            Get
                Return m_owner
            End Get
        End Property

        ''' <summary>
        ''' Gets the owner of this proxy.
        ''' </summary>
        <Browsable(False)>
        Protected ReadOnly Property Owner() As T
            Get
                Return m_owner
            End Get
        End Property

        <Browsable(False)>
        Public Overridable ReadOnly Property IsParsable() As Boolean Implements IGH_GooProxy.IsParsable
            Get
                ' Together with FromString returning False, this means a base proxy accepts no
                ' text input; a parsable proxy has to override both members.
                Return False
            End Get
        End Property

        Public Overridable Function FormatInstance() As String Implements IGH_GooProxy.FormatInstance
            Return m_owner.ToString()
        End Function

        Public Overridable Function MutateString(ByVal [in] As String) As String Implements IGH_GooProxy.MutateString
            Return [in]
        End Function

        Public Overridable Overloads Function FromString(ByVal [in] As String) As Boolean Implements IGH_GooProxy.FromString
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return FormatInstance()
        End Function

        <Browsable(False)>
        Public Property UserString() As String Implements IGH_GooProxy.UserString
            Get
                ' Setting the value back to Nothing restores the fallback to FormatInstance, so
                ' the text follows the owner again.
                If (m_userstring Is Nothing) Then
                    Return FormatInstance()
                End If
                Return m_userstring
            End Get
            Set(ByVal value As String)
                m_userstring = value
            End Set
        End Property

        <Description("Validity of target data")>
        <Category("Misc")>
        Public Overridable ReadOnly Property Valid() As Boolean Implements IGH_GooProxy.Valid
            Get
                Return m_owner.IsValid
            End Get
        End Property

        <Description("Name of target data type")>
        <Category("Misc")>
        Public ReadOnly Property TypeName() As String Implements IGH_GooProxy.TypeName
            Get
                Return m_owner.TypeName
            End Get
        End Property

        <Description("Description of target data type")>
        <Category("Misc")>
        Public ReadOnly Property TypeDescription() As String Implements IGH_GooProxy.TypeDescription
            Get
                Return m_owner.TypeDescription
            End Get
        End Property

        Protected Function NumberToString(ByVal number As Double) As String
            ' Rounds to 12 decimals before formatting to hide floating-point noise, e.g. 0.1 + 0.2
            ' (0.30000000000000004) prints as 0.3.
            Return String.Format("{0}", Math.Round(number, 12))
        End Function

        Protected Function StringToNumber(ByVal text As String) As Double
            Dim d As Double
            ' Returns NaN instead of throwing when the text cannot be converted, so callers must
            ' test the result with Double.IsNaN.
            If GH_Convert.ToDouble(text, d, GH_Conversion.Both) Then
                Return d
            Else
                Return Double.NaN
            End If
        End Function
    End Class

End Namespace
