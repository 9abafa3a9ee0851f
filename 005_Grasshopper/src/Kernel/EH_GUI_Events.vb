' Event argument classes carried by definition and display events. An object change holds the
' object that raised it, a change kind, an optional free-text description for custom changes, and
' an optional tag that listeners can read back as a typed value. The other classes hold a single
' flag, a single definition reference, or nothing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Isobox

Imports System.Windows.Forms
Imports System.Drawing


Namespace Grasshopper.Kernel
''' <summary>
''' Each constructor sets the sender and the kind, and any field it does not receive stays Nothing.
''' Tag is Nothing for the constructors without a tag, and CustomType is Nothing unless a
''' description constructor was used.
''' </summary>
Public Class EH_ObjectChangedEventArgs
    Inherits EventArgs

#Region " Members "
    Protected m_sender As Kernel.IEH_DefinitionObject
    Protected m_type As Kernel.EH_ChangeKind
    Protected m_custom As String
    Protected m_tag As Object

#End Region


#Region " Constructors "

    Public Sub New(ByVal eSender As Kernel.IEH_DefinitionObject, ByVal eType As Kernel.EH_ChangeKind)
        m_sender = eSender
        m_type = eType
    End Sub
    Public Sub New(ByVal eSender As Kernel.IEH_DefinitionObject, ByVal eType As Kernel.EH_ChangeKind, ByVal eTag As Object)
        m_sender = eSender
        m_type = eType
        m_tag = eTag
    End Sub
    ''' <summary>
    ''' Passing a description fixes Type to custom, so CustomType is filled only for that kind.
    ''' </summary>
    Public Sub New(ByVal eSender As Kernel.IEH_DefinitionObject, ByVal eCustomDescription As String)
        m_sender = eSender
        m_type = Kernel.EH_ChangeKind.custom
        m_custom = eCustomDescription
    End Sub
    Public Sub New(ByVal eSender As Kernel.IEH_DefinitionObject, ByVal eCustomDescription As String, ByVal eTag As Object)
        m_sender = eSender
        m_type = Kernel.EH_ChangeKind.custom
        m_custom = eCustomDescription
        m_tag = eTag
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Sender() As Kernel.IEH_DefinitionObject
        Get
            Return m_sender
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing, meaning the default of T, when the tag is missing or of another type. For
    ''' example, CastTag(Of Integer) on a String tag gives 0, which cannot be told apart from a
    ''' stored 0.
    ''' </summary>
    Public Function CastTag(Of T)() As T
        If m_tag Is Nothing Then Return Nothing
        If Not TypeOf (m_tag) Is T Then Return Nothing
        Return DirectCast(m_tag, T)
    End Function
    Public ReadOnly Property Tag() As Object
        Get
            Return m_tag
        End Get
    End Property
    Public ReadOnly Property Type() As Kernel.EH_ChangeKind
        Get
            Return m_type
        End Get
    End Property
    Public ReadOnly Property CustomType() As String
        Get
            Return m_custom
        End Get
    End Property

#End Region

End Class
''' <summary>
''' Holds no data; handlers learn only that attributes changed.
''' </summary>
Public Class EH_AttributesChangedEventArgs
    Inherits EventArgs
End Class

''' <summary>
''' Definition is the only member here with a setter, so any code holding the instance can replace
''' the reference after construction.
''' </summary>
Public Class EH_PingDefinitionEventArgs
    Inherits EventArgs

    Protected m_definition As Kernel.EH_Definition
    Public Property Definition() As Kernel.EH_Definition
        Get
            Return m_definition
        End Get
        Set(ByVal value As Kernel.EH_Definition)
            m_definition = value
        End Set
    End Property

End Class
''' <summary>
''' The only constructor takes the flag, so whoever raises the event always sets ForceRedraw
''' explicitly, and it cannot change afterwards.
''' </summary>
Public Class EH_DisplayExpiredEventArgs
    Inherits EventArgs

#Region " Members "
    Protected m_redraw As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New(ByVal eForceRedraw As Boolean)
        m_redraw = eForceRedraw
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property ForceRedraw() As Boolean
        Get
            Return m_redraw
        End Get
    End Property

#End Region
End Class
''' <summary>
''' The only constructor takes the flag, so ForceRedraw is set by whoever raises the event and is
''' read-only afterwards.
''' </summary>
Public Class EH_PreviewExpiredEventArgs
    Inherits EventArgs

#Region " Members "
    Protected m_redraw As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New(ByVal eForceRedraw As Boolean)
        m_redraw = eForceRedraw
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property ForceRedraw() As Boolean
        Get
            Return m_redraw
        End Get
    End Property

#End Region
End Class
''' <summary>
''' Recompute is set once through the constructor and cannot change afterwards.
''' </summary>
Public Class EH_SolutionExpiredEventArgs
    Inherits EventArgs

#Region " Members "
    Protected m_recompute As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New(ByVal eRecompute As Boolean)
        m_recompute = eRecompute
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Recompute() As Boolean
        Get
            Return m_recompute
        End Get
    End Property

#End Region
End Class
End Namespace
