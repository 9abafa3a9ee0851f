Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' The TextBalloon class represents free form text on the canvas.
  ''' Balloons can optionally be linked to other objects on the canvas.
  ''' </summary>
  Public Class GH_TextBalloon
    Inherits GH_DocumentObject

#Region "Member Variables"

    Private m_text As String
    Private m_anchor As Guid

#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New("Text Balloon", "Balloon", "A thought balloon for annotation", "Params", "Util")
      ' Environment.NewLine splits the default text over three lines.
      m_text = "Some random text that" + Environment.NewLine +
               "serves as an explanation" + Environment.NewLine +
               "or documentation"
    End Sub

#End Region

#Region "Attributes"

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_TextBalloonAttributes(Me)
    End Sub

#End Region

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TextBalloon_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' A hidden exposure keeps the balloon out of the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

#Region "Properties"

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{5DCAD41A-2CC6-4f24-A0E2-FBE949E0A7EE}")
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the font used on this object. This will always
    ''' be the Standard font.
    ''' </summary>
    Public Property BalloonFont As Drawing.Font
      Get
        ' The font is fixed, and any value passed to the setter is ignored.
        Return GH_FontServer.Standard
      End Get
      Set(ByVal value As Drawing.Font)
        ' Noop
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text used on this balloon.
    ''' </summary>
    Public Property BalloonText As String
      Get
        Return m_text
      End Get
      Set(ByVal value As String)
        m_text = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Instance Guid of the anchored object.
    ''' Returns Guid.Empty if this object is not anchored to anything.
    ''' </summary>
    Public Property BalloonAnchor As Guid
      Get
        Return m_anchor
      End Get
      Set(ByVal value As Guid)
        m_anchor = value
      End Set
    End Property

#End Region

#Region "IO"

    ''' <summary>
    ''' Serialization method at document saving.
    ''' </summary>
    ''' <param name="writer">The writer that can serialize items.</param>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Guid.Empty is written as-is for an unanchored balloon, so Read gets it back as "not
      ' anchored".
      writer.SetString("BalloonText", m_text)
      writer.SetGuid("BalloonAnchor", m_anchor)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Deserialization method at document opening.
    ''' </summary>
    ''' <param name="reader">The reader that can deserialize items.</param>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Defaults are set before reading so that a file lacking either key still loads with
      ' placeholder text and no anchor, rather than keeping the values this instance had before.
      m_text = "<content>"
      m_anchor = Guid.Empty
      ' The keys must match the ones used in Write, or saved text and anchors are silently dropped
      ' on reload.
      reader.TryGetString("BalloonText", m_text)
      reader.TryGetGuid("BalloonAnchor", m_anchor)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
