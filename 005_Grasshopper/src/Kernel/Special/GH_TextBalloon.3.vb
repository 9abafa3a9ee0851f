' Defines a hidden annotation object that holds a text string and an anchor Guid, and hands its
' drawing to GH_TextBalloonAttributes, which CreateAttributes builds. Write stores the text and
' the anchor under named keys before the base object's data, and Read restores them with the same
' keys.
Imports Grasshopper
Imports System.Drawing
Imports GH_IO
Imports GH_IO.Serialization
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Special
  Public Class GH_TextBalloon
    Inherits GH_DocumentObject

    Public Sub New()
      MyBase.New("文本气球", "Balloon", "一个用于注释的思想气球", "Params", "Util")
    End Sub

    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_TextBalloonAttributes(Me)
    End Sub
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_TextBalloon_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Dim x As GH_Exposure = GH_Exposure.hidden
        Return x
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{5DCAD41A-2CC6-4f24-A0E2-FBE949E0A7EE}")
      End Get
    End Property

    Private m_text As String = "一些作为" & System.Environment.NewLine & "说明或文档的" & System.Environment.NewLine & "随机文本"
    Private m_anchor As Guid

#Region "properties"

    ''' <summary>
    ''' The getter always returns GH_FontServer.Standard and the setter discards its value, so the
    ''' font is never per-balloon and is not serialized.
    ''' </summary>
    Public Property BalloonFont() As Font
      Get
        Return GH_FontServer.Standard
      End Get
      Set(ByVal value As Font)

      End Set
    End Property

    Public Property BalloonText() As String
      Get
        Return Me.m_text
      End Get
      Set(ByVal value As String)
        Me.m_text = value
      End Set
    End Property

#End Region

    Public Property BalloonAnchor As Guid
      Get
        Return Me.m_anchor
      End Get
      Set(ByVal value As Guid)
        Me.m_anchor = value
      End Set
    End Property


#Region "IO implementation"

    ''' <summary>
    ''' The key names here must match those used in Read, or saved balloons will load with the reset
    ''' defaults.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Call writer.SetString("BalloonText", Me.m_text)
      Call writer.SetGuid("BalloonAnchor", Me.m_anchor)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Both fields are reset first because a TryGet call that finds no key leaves its target as
      ' it was, so a file without BalloonAnchor loads with Guid.Empty.
      Me.m_text = "<content>"
      Me.m_anchor = Guid.Empty

      Call reader.TryGetString("BalloonText", Me.m_text)
      Call reader.TryGetGuid("BalloonAnchor", Me.m_anchor)

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
