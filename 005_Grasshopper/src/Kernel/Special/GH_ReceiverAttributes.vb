' Draws a receiver on the Wires channel as a set of concentric rings around its input grip. It
' then adds wires from sources, chosen by the owner's WireAppearance, and shows a source-count tag
' when no wire was drawn and DrawTag is on. The Objects channel is left to the floating-parameter
' base renderer.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special

  Public Class GH_ReceiverAttributes
    Inherits GH_FloatingParamAttributes

    Private m_receiver As GH_Receiver
    Public Sub New(owner As GH_Receiver)
      MyBase.New(owner)
      m_receiver = owner
    End Sub

    ''' <summary>
    ''' Wires run from the source's output grip to this input grip as wireless type, with selection
    ''' flags from both ends.
    ''' </summary>
    Private Sub DrawReceiverWire(G As GH_Painter, source As IGH_Param)
      G.DrawConnection(source.Attributes.OutputGrip, InputGrip, GH_WireDirection.right, GH_WireDirection.left,
                       source.Attributes.Selected, Selected, GH_WireType.wireless)
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Drawing.Graphics, channel As GH_CanvasChannel)

      Select Case channel

        Case GH_CanvasChannel.Wires

          ' Draws seven rings of radius 6, 9, 12 up to 24, each centred on the input grip, with
          ' alpha from GH_GraphicsUtil.BlendInteger for that radius.
          For i = 6 To 24 Step 3
            Dim pn_frame As New Drawing.Pen(Drawing.Color.FromArgb(GH_GraphicsUtil.BlendInteger(6, 24, 100, 10, i), Drawing.Color.Black), 1.5F)
            graphics.DrawEllipse(pn_frame, InputGrip.X - i, InputGrip.Y - i, 2 * i, 2 * i)
            pn_frame.Dispose()
          Next

          ' Counts wires actually drawn, so the tag below appears only when none were.
          Dim count As Integer = 0
          Select Case m_receiver.WireAppearance
            Case GH_Receiver.GH_WireAppearance.selected
              ' If the receiver is selected, every source wire is drawn; otherwise only wires
              ' whose source's top-level object is selected.
              If (Me.Selected) Then
                For Each source As IGH_Param In Owner.Sources
                  count += 1
                  DrawReceiverWire(canvas.Painter, source)
                Next
              Else
                For Each source As IGH_Param In Owner.Sources
                  If (source.Attributes.GetTopLevel.Selected) Then
                    count += 1
                    DrawReceiverWire(canvas.Painter, source)
                  End If
                Next
              End If
            Case GH_Receiver.GH_WireAppearance.always
              For Each source In Owner.Sources
                count += 1
                DrawReceiverWire(canvas.Painter, source)
              Next
          End Select

          ' Runs for the never setting, and also when no selection matched under selected, e.g. 3
          ' unselected sources give the text "3" plus a marker glyph.
          If (count = 0) Then
            If (m_receiver.DrawTag) Then
              Dim txt As String = String.Concat(m_receiver.SourceCount.ToString(), ChrW(&H25BA))
              Dim fnt As Drawing.Font = GH_FontServer.Large
              Dim sze As Drawing.SizeF = GH_FontServer.MeasureString(txt, fnt)
              ' The text is right-aligned 3 pixels left of the input grip and vertically centred
              ' on it.
              graphics.DrawString(txt, fnt, Drawing.Brushes.Black, InputGrip.X - (sze.Width + 3.0F), InputGrip.Y - 0.5F * sze.Height)
            End If
          End If

        Case GH_CanvasChannel.Objects
          MyBase.Render(canvas, graphics, channel)

      End Select

    End Sub

  End Class

End Namespace
