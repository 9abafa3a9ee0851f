' Provides a colour swatch panel and the event args it raises. The swatch paints its colour as its
' background and raises ColourChanged whenever Colour actually changes. A change can come from
' code, from a picker menu opened by a click, or from a drop. Dragging from the swatch packs the
' colour into an XML GH_LooseChunk sent as text. A drop is accepted only when such text holds a
' "Colour" item, so swatches can pass colours to one another.
Imports System.ComponentModel
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

  Public Class GH_ColourSwatchEventArgs : Inherits EventArgs

    Private m_colour As Color

    Public Sub New(colour As Color)
      Me.m_colour = colour
    End Sub

    Public ReadOnly Property Colour As Color
      Get
        Return Me.m_colour
      End Get
    End Property

  End Class

  Public Class GH_ColourSwatchControl : Inherits GH_DoubleBufferedPanel

    Private m_colour As Color = Color.HotPink

    Public Event ColourChanged(sender As Object, e As GH_ColourSwatchEventArgs)

    Public Sub New()
      Me.AllowDrop = True
    End Sub

    Public Property Colour As Color
      Get
        Return Me.m_colour
      End Get
      Set(value As Color)

        ' Assigning the colour already held is silent: no repaint and no event.
        If Me.m_colour = value Then
          Return
        End If

        Me.m_colour = value
        Me.Invalidate()
        RaiseEvent ColourChanged(Me, New GH_ColourSwatchEventArgs(value))

      End Set
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
      ' A panel with zero width or height is not drawn.
      If Me.Width < 1 OrElse Me.Height < 1 Then Return

      Try
        Dim bounds As Rectangle = Me.ClientRectangle
        GH_GraphicsUtil.RenderColourIcon(e.Graphics, bounds, Me.Colour, Global_Proc.UiAdjust(1.0F))

      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' All drawing happens in OnPaintBackground.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      '  Do nothing here.
    End Sub

    ''' <summary>
    ''' Where the last left or right press happened; MouseUp compares against it to tell a click
    ''' from a drag, and MouseMove measures drag distance from it.
    ''' </summary>
    Private m_mouseDownPoint As Point

    Private Sub GH_ColourSwatchControl_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left, Windows.Forms.MouseButtons.Right
          m_mouseDownPoint = e.Location
      End Select
    End Sub

    Private Sub GH_ColourSwatchControl_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left, Windows.Forms.MouseButtons.Right
          ' The menu opens only when the release lands exactly on the press point; any movement
          ' counts as a drag.
          If m_mouseDownPoint = e.Location Then
            Dim ts = New ToolStripDropDown()
            GH_DocumentObject.Menu_AppendItem(ts, "Colour")
            ' The picker reports through MenuColourChanged, which sets Colour and so raises
            ' ColourChanged.
            GH_DocumentObject.Menu_AppendColourPicker(ts, Me.Colour, AddressOf MenuColourChanged)
            ts.Show(Me, e.Location)
          End If
      End Select
    End Sub

    Private Sub GH_MaterialPreviewControl_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
      If e.Button = Windows.Forms.MouseButtons.Left Then

        Dim deltaX As Integer = Math.Abs(e.X - Me.m_mouseDownPoint.X)
        Dim deltaY As Integer = Math.Abs(e.Y - Me.m_mouseDownPoint.Y)
        ' Moving more than 10 pixels on either axis starts a drag. Example: a press at (5,5) and a
        ' move to (16,7) give deltaX 11, which starts it.
        If deltaX > 10 OrElse deltaY > 10 Then

          Dim dropdata = New GH_IO.Serialization.GH_LooseChunk("DragDropData")
          dropdata.SetDrawingColor("Colour", Me.Colour)
          ' The XML string is handed over as plain text, which is why DragEnter and DragDrop look
          ' for DataFormats.Text.
          Me.DoDragDrop(dropdata.Serialize_Xml(), DragDropEffects.Copy)

        End If

      End If
    End Sub

    Private Sub GH_MaterialPreviewControl_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter

      ' The text is fully parsed just to choose the drop effect; text that fails to parse is
      ' refused.
      If e.Data.GetDataPresent(DataFormats.Text) Then

        Try

          Dim dropString As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
          Dim dropData = New GH_IO.Serialization.GH_LooseChunk("DragDropData")
          dropData.Deserialize_Xml(dropString)

          If dropData.ItemExists("Colour") Then
            e.Effect = DragDropEffects.Copy
          Else
            e.Effect = DragDropEffects.None
          End If

        Catch ex As Exception

          e.Effect = DragDropEffects.None

        End Try

      End If
    End Sub
    Private Sub GH_MaterialPreviewControl_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop

      If e.Data.GetDataPresent(DataFormats.Text) Then

        Try

          Dim dropString As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
          Dim dropData = New GH_IO.Serialization.GH_LooseChunk("DragDropData")
          dropData.Deserialize_Xml(dropString)

          If dropData.ItemExists("Colour") Then
            ' Setting through Colour repaints the swatch and raises ColourChanged if the colour
            ' differs.
            Me.Colour = dropData.GetDrawingColor("Colour")
          End If

        Catch ex As Exception
        End Try

      End If

    End Sub

    Private Sub MenuColourChanged(sender As GH_ColourPicker, e As GH_ColourPickerEventArgs)
      Me.Colour = e.Colour
    End Sub

  End Class

End Namespace
