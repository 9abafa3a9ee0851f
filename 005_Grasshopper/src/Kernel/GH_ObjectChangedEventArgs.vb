Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Type is Custom only for the overloads that take a description. CustomType is Nothing
  ''' otherwise, and Tag is Nothing unless passed in.
  ''' </summary>
  Public Class GH_ObjectChangedEventArgs
    Inherits EventArgs

#Region "Members"

    ''' <summary>
    ''' Protected rather than private, so derived event args can change these after construction
    ''' while outside callers only read them through the properties.
    ''' </summary>
    Protected m_sender As IGH_DocumentObject
    Protected m_type As GH_ObjectEventType
    Protected m_custom As String

    ''' <summary>
    ''' Only the two overloads that take eTag assign this, so the other overloads keep this
    ''' initializer's Nothing.
    ''' </summary>
    Protected m_tag As Object = Nothing

#End Region

#Region "Construction"

    ''' <summary>
    ''' eType is stored as given, so passing Custom here yields a Custom event whose CustomType is
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal eSender As IGH_DocumentObject, ByVal eType As GH_ObjectEventType)

      m_sender = eSender
      m_type = eType
      m_custom = Nothing

    End Sub
    Public Sub New(ByVal eSender As IGH_DocumentObject, ByVal eType As GH_ObjectEventType, ByVal eTag As Object)

      m_sender = eSender
      m_type = eType
      m_tag = eTag
      m_custom = Nothing

    End Sub
    ''' <summary>
    ''' Passing a description always sets Type to Custom.
    ''' </summary>
    Public Sub New(ByVal eSender As IGH_DocumentObject, ByVal eCustomDescription As String)

      m_sender = eSender
      m_type = GH_ObjectEventType.Custom
      m_custom = eCustomDescription

    End Sub
    ''' <summary>
    ''' A Nothing description is stored as is, so Type is Custom while CustomType stays Nothing.
    ''' </summary>
    Public Sub New(ByVal eSender As IGH_DocumentObject, ByVal eCustomDescription As String, ByVal eTag As Object)

      m_sender = eSender
      m_type = GH_ObjectEventType.Custom
      m_custom = eCustomDescription
      m_tag = eTag

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' No constructor checks eSender, so this returns Nothing if a caller passed Nothing.
    ''' </summary>
    Public ReadOnly Property Sender As IGH_DocumentObject
      Get
        Return m_sender
      End Get
    End Property
    Public ReadOnly Property Tag As Object
      Get
        Return m_tag
      End Get
    End Property
    Public ReadOnly Property Type As GH_ObjectEventType
      Get
        Return m_type
      End Get
    End Property
    Public ReadOnly Property CustomType As String
      Get
        Return m_custom
      End Get
    End Property

#End Region

  End Class
End Namespace
