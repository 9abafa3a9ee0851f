' Draws one wire between two parameters as a canvas decoration. The constructor stores source,
' target, colour and pen width. Paint acts only on the Wires channel, where it gets a path from
' the source's output grip to the target's input grip and strokes it.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas.TagArtists
  Public Class GH_TagArtist_WirePainter
    Inherits GH_TagArtist
    Private m_source As IGH_Param
    Private m_target As IGH_Param
    Private m_colour As Color
    Private m_width As Integer
    Public Sub New(ByVal source As IGH_Param, ByVal target As IGH_Param, ByVal colour As Color, ByVal width As Integer)
      MyBase.New(WirePainter_ID)
      m_source = source
      m_target = target
      m_colour = colour
      m_width = width
    End Sub
    ''' <summary>
    ''' Every wire painter shares this fixed ID.
    ''' </summary>
    Public Shared ReadOnly Property WirePainter_ID() As Guid
      Get
        Return New Guid("{B835019C-6939-438f-A743-D8818D27A223}")
      End Get
    End Property

    Public Overrides Sub Paint(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then
        Dim pen As Pen = New Pen(m_colour, m_width)
        Dim path As GraphicsPath = GH_Painter.ConnectionPath(m_source.Attributes.OutputGrip, m_target.Attributes.InputGrip, GH_WireDirection.right, GH_WireDirection.left)
        canvas.Graphics.DrawPath(pen, path)
        path.Dispose()
        pen.Dispose()
      End If
    End Sub
  End Class
End Namespace
