' Wraps a graph so its name, description and validity can be shown as read-only properties, in a
' plain form holding an IGH_Graph and a generic form that keeps the graph's concrete type. Both
' forms take the graph in the constructor and keep it for their lifetime. Every property is read
' from the graph on each access, so nothing is cached and changes to the graph show up at once.
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Graphs

  Public Class GH_GraphProxyObject
    Implements IGH_GraphProxyObject

#Region " Private members "
    Private m_owner As IGH_Graph
#End Region

#Region " Constructors "
    Public Sub New(n_owner As IGH_Graph)
      ' A null owner is reported through Tracing.Assert under its own Guid, and the property
      ' getters all dereference m_owner.
      If n_owner Is Nothing Then Tracing.Assert(New Guid("{7254C140-610E-42f8-BFDF-5E44EED1B807}"), "GH_GraphProxyObject cannot be constructed with a null reference")
      m_owner = n_owner
    End Sub
#End Region

#Region " Private properties "

    ''' <summary>
    ''' The Description and Category attributes from System.ComponentModel supply the help text and
    ''' the grouping that a property grid shows for each property.
    ''' </summary>
    <Description("Name of graph class")>
    <Category("Class")>
    Public ReadOnly Property Name As String Implements IGH_GraphProxyObject.Name
      Get
        Return m_owner.Name
      End Get
    End Property

    <Description("Description of graph class")>
    <Category("Class")>
    Public ReadOnly Property Description As String Implements IGH_GraphProxyObject.Description
      Get
        Return m_owner.Description
      End Get
    End Property

    <Description("True if graph is valid")>
    <Category("Graph")>
    Public ReadOnly Property IsValid As Boolean Implements IGH_GraphProxyObject.IsValid
      Get
        Return m_owner.IsValid
      End Get
    End Property

#End Region

  End Class

  Public Class GH_GraphProxyObject(Of T As IGH_Graph)
    Implements IGH_GraphProxyObject

#Region " Private members "
    Private m_owner As T
#End Region

#Region " Constructors "
    Public Sub New(n_owner As T)
      If n_owner Is Nothing Then Tracing.Assert(New Guid("{91E09C04-FD89-468f-97D4-74E59F8129D2}"), "GH_GraphProxyObject cannot be constructed with a null reference")
      m_owner = n_owner
    End Sub
#End Region

    ''' <summary>
    ''' Gives subclasses the graph as its concrete type T, so they can expose further properties
    ''' without casting.
    ''' </summary>
    Protected ReadOnly Property Owner As T
      Get
        Return m_owner
      End Get
    End Property


#Region " Private properties "

    <Description("Name of graph class")>
    <Category("Class")>
    Public ReadOnly Property Name As String Implements IGH_GraphProxyObject.Name
      Get
        Return m_owner.Name
      End Get
    End Property

    <Description("Description of graph class")>
    <Category("Class")>
    Public ReadOnly Property Description As String Implements IGH_GraphProxyObject.Description
      Get
        Return m_owner.Description
      End Get
    End Property

    <Description("True if graph is valid")>
    <Category("Graph")>
    Public ReadOnly Property IsValid As Boolean Implements IGH_GraphProxyObject.IsValid
      Get
        Return m_owner.IsValid
      End Get
    End Property

#End Region

  End Class

End Namespace
