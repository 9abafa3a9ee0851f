' Draws the canvas box for the obsolete Boolean switch: a name area on the left and a 40-unit
' switch area on the right that carries the output grip. Layout sizes the box from the nickname.
' PrepareForRender builds the two capsules only when they are missing, and ExpireLayout disposes
' them, so any change that calls ExpireLayout makes them be rebuilt before the next render.
' Double-clicking with the left button flips the owner's value and starts a new solution.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Special

  Public Class GH_BooleanSwitchAttributesObsolete
    Inherits GH_Attributes(Of GH_BooleanSwitch_Obsolete)

#Region "Data members"

    ''' <summary>
    ''' Cached capsule for the nickname area; it is created in PrepareForRender and disposed in
    ''' ExpireLayout.
    ''' </summary>
    Private m_nameCapsule As GH_Capsule
    Private m_switchCapsule As GH_Capsule

#End Region

#Region "Constructors"

    Public Sub New(ByVal owner As GH_BooleanSwitch_Obsolete)
      MyBase.New(owner)
      Me.PerformLayout()
    End Sub

#End Region

#Region "Layout Methods"

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()

      ' Each capsule is disposed before its reference is cleared, so its resources are released
      ' rather than left for collection.
      If (m_nameCapsule IsNot Nothing) Then
        m_nameCapsule.Dispose()
        m_nameCapsule = Nothing
      End If

      If (m_switchCapsule IsNot Nothing) Then
        m_switchCapsule.Dispose()
        m_switchCapsule = Nothing
      End If
    End Sub

    Protected Overrides Sub Layout()
      Dim textSize As SizeF = GH_FontServer.MeasureString(Owner.NickName, GH_FontServer.Standard)
      ' Width is the text width plus 10, with a floor of 20, plus 40 for the switch; for example,
      ' a 50-wide name gives 60 + 40 = 100 units, always 20 high.
      Bounds = New RectangleF(Pivot.X, Pivot.Y, Math.Max(20.0F, textSize.Width + 10.0F) + 40.0F, 20.0F)
      ' Snaps the box to whole numbers.
      Bounds = GH_Convert.ToRectangle(Bounds)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region "Response Methods"

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left) Then
        Owner.RecordUndoEvent("Switch Toggle")
        Owner.SwitchValue = Not Owner.SwitchValue
        ' Discarding the capsules makes the next render rebuild them.
        ExpireLayout()
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      Else
        Return GH_ObjectResponse.Ignore
      End If
    End Function

#End Region

#Region "Render Methods"

    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
      If (m_nameCapsule Is Nothing) Then
        Dim nameBox As RectangleF = Bounds
        nameBox.Width = nameBox.Width - 40.0F
        m_nameCapsule = GH_Capsule.CreateTextCapsule(nameBox, nameBox, GH_Palette.Hidden, Owner.NickName)
      End If

      If (m_switchCapsule Is Nothing) Then
        Dim switchBox As RectangleF = Bounds
        ' The switch area is the rightmost 40 units, matching the 40 added in Layout and taken off
        ' the name box above.
        switchBox.X = switchBox.Right - 40.0F
        switchBox.Width = 40.0F
        m_switchCapsule = GH_Capsule.CreateCapsule(switchBox, GH_Palette.Normal)
        m_switchCapsule.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          ' Nothing is drawn when the box is off-screen (with a 10-unit margin) or when
          ' PrepareForRender has not yet built the capsules.
          If (canvas.Viewport.IsVisible(Bounds, 10.0F) AndAlso m_nameCapsule IsNot Nothing AndAlso m_switchCapsule IsNot Nothing) Then
            m_nameCapsule.Render(graphics, Selected, Owner.Locked, True)
            m_switchCapsule.Render(graphics, Selected, Owner.Locked, False)

            ' The True/False label is skipped at zoom 0.5 and below.
            If (canvas.Viewport.Zoom > 0.5) Then
              If (Owner.SwitchValue) Then
                graphics.DrawString("True", GH_FontServer.Standard, Brushes.Black, m_switchCapsule.Box.X + 4, m_switchCapsule.Box.Y + 3)
              Else
                graphics.DrawString("False", GH_FontServer.Standard, Brushes.Black, m_switchCapsule.Box.X + 4, m_switchCapsule.Box.Y + 3)
              End If
            End If
          End If
      End Select
    End Sub

#End Region

  End Class

End Namespace
