' Draws a relay on the canvas as a rounded capsule centred on its pivot, widened to fit the
' display name, with grips shown as solid half-discs at both ends. A left double-click deletes the
' relay through its splice-and-remove routine. It then stores the returned actions as one undo
' step and starts a new solution. Other buttons fall through to the base handling.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel.Special

  Public NotInheritable Class GH_RelayAttributes
    Inherits GH_Attributes(Of GH_Relay)

    Public Sub New(ByVal owner As GH_Relay)
      MyBase.New(owner)
    End Sub

    Public Overloads Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overloads Overrides Sub Layout()
      ' The pivot is snapped to whole coordinates so the integer bounds below stay centred on it.
      MyBase.Pivot = GH_Convert.ToPoint(Pivot)

      ' The capsule is at least 40 by 16. A name widens it to the text width plus 16, so a 60-wide
      ' name gives 76.
      Dim rec As New Size(40, 16)

      If String.IsNullOrEmpty(Owner.DisplayName) = False Then
        rec.Width = Math.Max(rec.Width, GH_FontServer.StringWidth(Owner.DisplayName, GH_FontServer.StandardAdjusted) + 16)
      End If

      ' Bounds are centred on the pivot: pivot X 100 and width 40 give 80 to 120.
      Dim pLeft As Integer = CInt(Pivot.X - 0.5 * rec.Width)
      Dim pRight As Integer = CInt(Pivot.X + 0.5 * rec.Width)
      Dim pTop As Integer = CInt(Pivot.Y - 0.5 * rec.Height)
      Dim pBottom As Integer = CInt(Pivot.Y + 0.5 * rec.Height)

      Bounds = RectangleF.FromLTRB(pLeft, pTop, pRight, pBottom)
    End Sub

    Public Overrides ReadOnly Property PathName() As String
      Get
        Return Owner.DisplayName

      End Get
    End Property
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Canvas.GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Canvas.GH_ObjectResponse

      If e.Button = MouseButtons.Left Then

        ' The document is taken before SafeDelete removes the relay from it.
        Dim ghdoc As GH_Document = Owner.OnPingDocument

        Dim undoActions As List(Of Undo.IGH_UndoAction) = Owner.SafeDelete

        sender.Invalidate()

        ' Without a document the relay is still disconnected, but no undo record is pushed and no
        ' solution starts.
        If ghdoc IsNot Nothing Then
          ghdoc.UndoServer.PushUndoRecord(New Undo.GH_UndoRecord("Remove Relay", undoActions))
          ghdoc.NewSolution(False)
        End If

        'Change response code.
        Return GH_ObjectResponse.Handled

      Else

        Return MyBase.RespondToMouseDoubleClick(sender, e)

      End If
    End Function
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      ' Without a display name the title is just the object name; otherwise the display name
      ' follows it in brackets.
      If String.IsNullOrEmpty(Owner.DisplayName) Then
        e.Title = String.Format("{0}", Owner.Name)
      Else
        e.Title = String.Format("{0} ({1})", Owner.Name, Owner.DisplayName)
      End If
      e.Text = Owner.Description
      e.Description = MyBase.Owner.InstanceDescription
      e.Icon = Owner.Icon_24x24
    End Sub
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      Select Case channel

        Case GH_CanvasChannel.Wires
          ' Only incoming wires are drawn for the relay.
          RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])

        Case GH_CanvasChannel.Objects
          Dim has_name As Boolean = String.IsNullOrEmpty(Owner.DisplayName) = False

          Dim capsule As GH_Capsule = If(has_name, GH_Capsule.CreateTextCapsule(Bounds, Bounds, GH_Palette.Normal, Owner.DisplayName),
                                                   GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal))
          ' A radius of 8 on a 16-high box makes both ends semicircles.
          capsule.m_radius0 = 8
          capsule.m_radius1 = 8
          capsule.m_radius2 = 8
          capsule.m_radius3 = 8

          Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)
          capsule.RenderEngine.RenderBackground(graphics, canvas.Viewport.Zoom, style)

          Dim box0 As Rectangle = capsule.Box
          Dim box1 As Rectangle = capsule.Box

          ' Two 16-wide boxes at the ends hold the left and right half-discs, filled in the edge
          ' colour to mark the grips. They are drawn after the background and before the outlines,
          ' so the outline stays on top.
          box0.Width = 16
          box1.X = box1.Right - box0.Width
          box1.Width = box0.Width

          Dim brush As New SolidBrush(style.Edge)
          graphics.FillPie(brush, box0, 90, 180)
          graphics.FillPie(brush, box1, -90, 180)

          brush.Dispose()

          capsule.RenderEngine.RenderOutlines(graphics, canvas.Viewport.Zoom, style)

          If has_name Then
            capsule.RenderEngine.RenderText(graphics, style.Text)
          End If

          capsule.Dispose()

      End Select
    End Sub

  End Class

End Namespace
