' Lays out, draws and handles mouse input for a Boolean toggle on the canvas. Layout splits the
' box into a name area and a 50-wide button area on its right, then shrinks both by 2 units for
' drawing and hit-testing. Render rebuilds and disposes both capsules on every draw. The button
' shows "True" or "False" from the owner's value. Left-clicking inside the button at zoom 0.5 or
' more is captured on mouse down, and a double click there flips the value with an undo record and
' starts a new solution.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel


Namespace Grasshopper.Kernel.Special

  Public Class GH_BooleanToggleAttributes
    Inherits GH_Attributes(Of GH_BooleanToggle)

#Region "Boilerplate Data Members"

    Private m_name As RectangleF
    Private m_button As RectangleF

#End Region

#Region "Boilerplate Constructors"

    Public Sub New(ByVal owner As GH_BooleanToggle)
      MyBase.New(owner)
      Me.PerformLayout()
    End Sub

#End Region

#Region "Boilerplate Layout Methods"

    Protected Overrides Sub Layout()
      ' Rounds the pivot to whole units so the rectangles below start on whole coordinates.
      Pivot = GH_Convert.ToPoint(Pivot)

      Dim name_width As Integer = GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.StandardAdjusted)
      Dim button_width As Integer = 50

      ' The name area is the text width plus 16; for example, a 40-wide nickname gives 56, and
      ' with the 50-wide button the whole box is 106 by 22.
      name_width += 16

      m_name = New RectangleF(Pivot, New SizeF(name_width, 22))
      m_button = New RectangleF(m_name.Right, m_name.Top, button_width, m_name.Height)

      Bounds = RectangleF.Union(m_name, m_button)

      ' Bounds are taken before shrinking, so the inner rectangles sit 2 units inside the outer
      ' box.
      m_name.Inflate(-2.0F, -2.0F)
      m_button.Inflate(-2.0F, -2.0F)
    End Sub

#End Region

#Region "Boilerplate Properties"

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
      ' Only the button area gets the toggle tooltip; the rest falls back to the base tooltip.
      If (m_button.Contains(point)) Then
        e.Icon = Owner.Icon_24x24
        e.Title = "Boolean Toggle"
        e.Text = "Double click here to toggle the Boolean state"
      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

#End Region

#Region "Boilerplate Response Methods"

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Mouse down on the button is reported as handled so the base class does not act on it,
      ' leaving the press for the double-click handler.
      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso m_button.Contains(e.CanvasLocation)) Then
        Owner.RecordUndoEvent("Toggle")
        Owner.Value = Not Owner.Value
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled

      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function
#End Region

#Region "Boilerplate Render Methods"

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          If (canvas.Viewport.IsVisible(Bounds, 10.0F)) Then
            ' The implied style is fetched only to colour the nickname text to match the capsule's
            ' state.
            Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(GH_Palette.Normal, Selected, Owner.Locked, True)

            Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal)
            capsule.Font = GH_FontServer.StandardAdjusted
            capsule.AddOutputGrip(OutputGrip.Y)
            capsule.Render(graphics, Selected, Owner.Locked, True)
            capsule.Dispose()

            Dim textalpha As Integer = GH_Canvas.ZoomFadeLow
            ' The fade value from ZoomFadeLow sets the text alpha; at 0 the text is skipped, and
            ' an empty nickname is skipped too.
            If (textalpha > 0 AndAlso Owner.NickName.Length > 0) Then

              Dim textbrush = New SolidBrush(Color.FromArgb(textalpha, style.Text))
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, textbrush, m_name, GH_TextRenderingConstants.CenterCenter)

              textbrush.Dispose()
            End If

            '=================================================================
            'Draw Button Bit
            '=================================================================

            Dim button_palette As GH_Palette = GH_Palette.Black
            Dim button_capsule As GH_Capsule = GH_Capsule.CreateCapsule(m_button, button_palette, 1, 0)
            button_capsule.TextOrientation = GH_Orientation.horizontal_center
            button_capsule.Font = GH_FontServer.ConsoleAdjusted
            ' The button label follows the owner's current value, read at every render.
            button_capsule.Text = If(Owner.Value, "True", "False")
            button_capsule.Render(graphics, False, Owner.Locked, False)
            button_capsule.Dispose()

          End If

      End Select
    End Sub

#End Region

  End Class

End Namespace
