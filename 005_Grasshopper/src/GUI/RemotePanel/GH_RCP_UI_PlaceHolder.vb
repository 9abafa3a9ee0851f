' Provides a fixed-height node with no owner that reserves space in a group and draws as a soft
' checkerboard. The texture is cached and rebuilt only when the client size changes.
' GH_RCP_UI_Group.RemovePlaceHolders strips these nodes out.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.RemotePanel
  Public NotInheritable Class GH_RCP_UI_PlaceHolder
    Inherits Grasshopper.GUI.RemotePanel.GH_RCP_UI_Node
    Private m_placeholder_height As Integer

    Public Sub New(ByVal frontend As IGH_RCP_ParentControl, ByVal fixed_height As Integer)
      ' Guid.Empty is the owner id, and Owner returns Nothing, so right clicks fall through to the
      ' base handling.
      MyBase.New(frontend, Guid.Empty)

      Me.m_placeholder_height = fixed_height
    End Sub

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        Return m_placeholder_height
      End Get
    End Property

#Region "Display"

    Public Overrides ReadOnly Property Owner As Kernel.IGH_DocumentObject
      Get
        Return Nothing
      End Get
    End Property

    Private m_texture As Bitmap
    Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
      Me.CreateTexture()
      G.DrawImage(m_texture, Me.ClientArea)
    End Sub
    ''' <summary>
    ''' Returns at once when the cached bitmap already matches the client width and height.
    ''' Otherwise the old bitmap is disposed and a new 32-bit ARGB bitmap is filled with a light
    ''' two-tone checkerboard.
    ''' </summary>
    Private Sub CreateTexture()
      Dim client As Rectangle = Me.ClientArea
      If (m_texture IsNot Nothing) Then
        If (m_texture.Width = client.Width AndAlso m_texture.Height = client.Height) Then Return

        m_texture.Dispose()
        m_texture = Nothing
      End If

      m_texture = New Bitmap(client.Width, client.Height, Imaging.PixelFormat.Format32bppArgb)

      Dim G As Graphics = Graphics.FromImage(m_texture)
      Dim hatch As New HatchBrush(HatchStyle.LargeCheckerBoard, Color.FromArgb(250, 250, 250), Color.FromArgb(230, 230, 230))
      G.FillRectangle(hatch, 0, 0, client.Width, client.Height)
      hatch.Dispose()
      G.Dispose()

      ' The new texture is then passed through GH_MemoryBitmap's edge and blur filters, with
      ' Release(True) called afterwards.
      Dim bmp As New Kernel.GH_MemoryBitmap(m_texture)
      bmp.Filter_AlphaEdges(New Padding(3), 0)
      bmp.Filter_BlurAlpha(3, 3, 2)
      bmp.Release(True)

    End Sub

#End Region
  End Class
End Namespace
