' Exposes a graph's Name, Description and IsValid as read-only properties with category and
' description attributes, for display in a property grid. The non-generic class holds an
' IEH_Graph. The generic class holds a T and adds a protected typed Owner for subclasses. Every
' property reads through to the owner on each access, so values follow the graph's current state.
Namespace Grasshopper.Kernel.Graphs
Public Class EH_GraphProxyObject
    Implements IEH_GraphProxyObject

    Private m_owner As IEH_Graph

    Public Sub New(ByVal n_owner As IEH_Graph)
        ' ASSERT is given an identifying Guid and a message; the owner is assigned afterwards in
        ' either case.
        If n_owner Is Nothing Then ASSERT(New Guid("{7254C140-610E-42f8-BFDF-5E44EED1B807}"), "EH_GraphProxyObject cannot be constructed with a null reference")
        m_owner = n_owner
    End Sub

    <ComponentModel.Category("Class"), ComponentModel.Description("Name of graph class")> _
Public ReadOnly Property Name() As String Implements IEH_GraphProxyObject.Name
        Get
            Return m_owner.Name
        End Get
    End Property

    <ComponentModel.Category("Class"), ComponentModel.Description("Description of graph class")> _
    Public ReadOnly Property Description() As String Implements IEH_GraphProxyObject.Description
        Get
            Return m_owner.Description
        End Get
    End Property

    <ComponentModel.Category("Graph"), ComponentModel.Description("True if graph definition is valid")> _
    Public ReadOnly Property IsValid() As Boolean Implements IEH_GraphProxyObject.IsValid
        Get
            Return m_owner.IsValid
        End Get
    End Property

End Class

''' <summary>
''' Same exposure as the non-generic proxy, but subclasses can reach the concrete graph type through
''' Owner without casting.
''' </summary>
Public Class EH_GraphProxyObject(Of T As IEH_Graph)
    Implements IEH_GraphProxyObject

    Private m_owner As T

    Public Sub New(ByVal n_owner As T)
        If n_owner Is Nothing Then ASSERT(New Guid("{91E09C04-FD89-468f-97D4-74E59F8129D2}"), "EH_GraphProxyObject cannot be constructed with a null reference")
        m_owner = n_owner
    End Sub

    ''' <summary>
    ''' Protected so only derived proxies can reach the typed graph and add properties of their own.
    ''' </summary>
    Protected ReadOnly Property Owner() As T
        Get
            Return m_owner
        End Get
    End Property

    <ComponentModel.Category("Class"), ComponentModel.Description("Name of graph class")> _
Public ReadOnly Property Name() As String Implements IEH_GraphProxyObject.Name
        Get
            Return m_owner.Name
        End Get
    End Property

    <ComponentModel.Category("Class"), ComponentModel.Description("Description of graph class")> _
    Public ReadOnly Property Description() As String Implements IEH_GraphProxyObject.Description
        Get
            Return m_owner.Description
        End Get
    End Property

    <ComponentModel.Category("Graph"), ComponentModel.Description("True if graph definition is valid")> _
    Public ReadOnly Property IsValid() As Boolean Implements IEH_GraphProxyObject.IsValid
        Get
            Return m_owner.IsValid
        End Get
    End Property

End Class

End Namespace
