' Draws a receiver as a floating parameter. On the wires channel it adds fading rings around the
' input grip and either wireless connections to its sources or a source-count tag. Which wires
' appear depends on the receiver's WireAppearance and on the selection of the receiver and of each
' source's top-level object. When no wire is drawn and DrawTag is on, the number of sources is
' written left of the grip. The objects channel goes to the base renderer.
Option Explicit On
Option Strict Off

Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  Public Class GH_ReceiverAttributes
    Inherits GH_FloatingParamAttributes

#Region " Members "

    ''' <summary>
    ''' A typed copy of the owner, so WireAppearance and DrawTag can be read without casting Owner.
    ''' </summary>
    Private m_receiver As GH_Receiver

#End Region

#Region " Constructors "

    Public Sub New(ByVal owner As GH_Receiver)
      MyBase.New(owner)
      m_receiver = owner
    End Sub

#End Region

#Region " Rendering "

    Private Sub DrawReceiverWire(ByVal G As GH_Painter, ByVal source As IGH_Param)

      ' Connects the source's output grip to this input grip as a wireless wire type, passing both
      ' selection states to the painter.
      G.DrawConnection(source.Attributes.OutputGrip, InputGrip,
                       GH_WireDirection.right, GH_WireDirection.left,
                       source.Attributes.Selected, Selected,
                       GH_WireType.wireless)

    End Sub
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires

          ' Rings are drawn at radii 6, 9, 12, 15, 18, 21 and 24, seven in all. Each ring's alpha
          ' comes from BlendInteger with the range 6 to 24, the values 100 and 10, and the current
          ' radius.
          Dim radius As Integer = 6
          Do While radius <= 24
            Dim p As Pen = New Pen(Color.FromArgb(GH_GraphicsUtil.BlendInteger(6, 24, 100, 10, radius), System.Drawing.Color.Black), 1.5)
            graphics.DrawEllipse(p, InputGrip.X - radius, InputGrip.Y - radius, 2 * radius, 2 * radius)
            ' Each pen is disposed right after its ring is drawn.
            p.Dispose()
            radius += 3
          Loop

          ' Counts the wires drawn so the tag below can be suppressed whenever at least one wire
          ' is visible.
          Dim drawCount As Integer = 0
          ' The never mode has no case, so it draws no wires and leaves drawCount at zero.
          Select Case m_receiver.WireAppearance
            Case GH_Receiver.GH_WireAppearance.always
              For Each source As IGH_Param In Owner.Sources
                drawCount += 1
                DrawReceiverWire(canvas.Painter, source)
              Next
            Case GH_Receiver.GH_WireAppearance.selected
              ' A selected receiver shows every wire. Otherwise only wires from sources whose
              ' top-level object is selected are drawn.
              If (Selected) Then
                For Each source As IGH_Param In Owner.Sources
                  drawCount += 1
                  DrawReceiverWire(canvas.Painter, source)
                Next
              Else
                For Each source As IGH_Param In Owner.Sources
                  If (source.Attributes.GetTopLevel.Selected) Then
                    drawCount += 1
                    DrawReceiverWire(canvas.Painter, source)
                  End If
                Next
              End If
          End Select

          ' Example: with 3 sources and no wires drawn, the tag "3►" is placed 3 pixels left of
          ' the grip and centred on it vertically.
          If (drawCount = 0) Then
            If (m_receiver.DrawTag) Then
              Dim tag As String = m_receiver.SourceCount.ToString() + "►"
              Dim font As System.Drawing.Font = GH_FontServer.Large
              Dim font_size As SizeF = GH_FontServer.MeasureString(tag, font)
              graphics.DrawString(tag, font, System.Drawing.Brushes.Black, InputGrip.X - (font_size.Width + 3.0F), InputGrip.Y - 0.5F * font_size.Height)
            End If
          End If
        Case GH_CanvasChannel.Objects
          MyBase.Render(canvas, graphics, channel)
      End Select
    End Sub

#End Region

  End Class
End Namespace
