Imports System.Drawing

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Canvas note that stores its text and the Guid of the object it points at. Only these two
  ''' values plus the base state are written to files.
  ''' </summary>
  Public Class GH_TextBalloon
    Inherits GH_DocumentObject

#Region "Members"
    ''' <summary>
    ''' Contains the Text in the balloon
    ''' </summary>
    Private m_text As String = "Some random text that" & Environment.NewLine & _
                               "serves as an explanation" & Environment.NewLine & _
                               "or documentation"

    ''' <summary>
    ''' Runtime pointer to the connecting object or source of this balloon.
    ''' </summary>
    Private m_anchor As Guid

#End Region

#Region "Constructors"
    'All GH_DocumentObjects need to expose a constructor that can take
    'zero arguments. For Input/Output parameters this constructor initializes
    'the client object, for components this is where the documentation
    'is specified as well as default icon and exposure.
    Public Sub New()
      MyBase.New("Text Balloon", "Balloon", _
                 "A thought balloon for annotation", _
                 "Params", "Util")

    End Sub

    ''' <summary>
    ''' Overridden from GH_ActiveObject
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      ' Attributes are created per instance and hold a reference back to this balloon.
      m_attributes = New GH_TextBalloonAttributes(Me)
    End Sub

#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TextBalloon_24x24
      End Get
    End Property

    ''' <summary>
    ''' Exposure override for this component.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{5DCAD41A-2CC6-4f24-A0E2-FBE949E0A7EE}")
      End Get
    End Property
#End Region


    Public Property BalloonFont As Font
      Get
        Return GH_FontServer.Standard
      End Get
      Set(value As Font)
      End Set
    End Property

    Public Property BalloonText As String
      Get
        Return m_text
      End Get
      Set(value As String)
        m_text = value
      End Set
    End Property

    Public Property BalloonAnchor As Guid
      Get
        Return m_anchor
      End Get
      Set(value As Guid)
        m_anchor = value
      End Set
    End Property

#Region "I/O"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Item names must match those read in Read, or saved files load with the fallback values.
      writer.SetString("BalloonText", Me.m_text)
      writer.SetGuid("BalloonAnchor", Me.m_anchor)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Fallback text used when the file has no BalloonText item. It differs from the constructor
      ' default text.
      m_text = "<content>"
      ' Cleared first, so a file without BalloonAnchor does not keep the anchor from before the
      ' read.
      m_anchor = Guid.Empty

      reader.TryGetString("BalloonText", m_text)
      reader.TryGetGuid("BalloonAnchor", m_anchor)
      Return MyBase.Read(reader)
    End Function

#End Region
  End Class

End Namespace
