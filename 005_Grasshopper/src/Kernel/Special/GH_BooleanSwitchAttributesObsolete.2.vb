' Lays out and draws an older Boolean switch as a name capsule next to a fixed 40-unit switch
' capsule that shows True or False. Layout sizes the bounds from the owner's nickname.
' PrepareForRender builds both capsules lazily from those bounds, and ExpireLayout disposes them
' so they are rebuilt after the next layout. A left double-click flips the owner's value, records
' an undo step, expires the layout and recomputes the solution.
Imports GH_IO.Serialization
Imports Rhino.Geometry

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Drawing = System.Drawing

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Contains Layout and Render for GH_BooleanSwitch object
  ''' </summary>
  Public Class GH_BooleanSwitchAttributesObsolete
    Inherits GH_Attributes(Of GH_BooleanSwitch_Obsolete)

    Public Sub New(ByVal owner As GH_BooleanSwitch_Obsolete)
      MyBase.New(owner)
      ' Layout runs immediately, so Bounds is set before the first render or hit test.
      PerformLayout()
    End Sub

    Public Overrides Sub ExpireLayout()
      ' Disposing the capsules here forces PrepareForRender to rebuild them from the new Bounds.
      MyBase.ExpireLayout()
      If (Not m_nameCapsule Is Nothing) Then
        m_nameCapsule.Dispose()
        m_nameCapsule = Nothing
      End If
      If (Not m_switchCapsule Is Nothing) Then
        m_switchCapsule.Dispose()
        m_switchCapsule = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Width is the nickname width plus 10, with a floor of 20, plus 40 for the switch; height is
    ''' fixed at 20. A 50-unit name gives 60 + 40 = 100. Converting through GH_Convert.ToRectangle
    ''' snaps the bounds to whole-number coordinates.
    ''' </summary>
    Protected Overrides Sub Layout()

      'Size others...
      Dim nameSize As System.Drawing.Size = GH_FontServer.MeasureString(Owner.NickName, GH_FontServer.Standard)

      'Set proper bounds
      Bounds = New Drawing.RectangleF(Pivot.X, Pivot.Y, Math.Max(20, nameSize.Width + 10) + 40, 20)

      'Make sure everything aligns
      Bounds = GH_Convert.ToRectangle(Bounds)

    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Only the left button is handled; other buttons return Ignore. The undo event is recorded
    ''' before the value flips. ExpireLayout discards the cached capsules so they are rebuilt on the
    ''' next render.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Canvas.GH_Canvas, ByVal e As GUI.GH_CanvasMouseEvent) As Canvas.GH_ObjectResponse
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          Owner.RecordUndoEvent("Switch Toggle")
          Owner.SwitchValue = Not (Owner.SwitchValue)
          ExpireLayout()
          Owner.ExpireSolution(True)

          Return GH_ObjectResponse.Handled
      End Select
      Return GH_ObjectResponse.Ignore
    End Function

    Private m_nameCapsule As GH_Capsule
    Private m_switchCapsule As GH_Capsule

    ''' <summary>
    ''' The name capsule covers all of Bounds except the rightmost 40 units. The switch capsule
    ''' covers those 40 units and carries the output grip at OutputGrip.Y.
    ''' </summary>
    Protected Overrides Sub PrepareForRender(ByVal canvas As Canvas.GH_Canvas)
      If (m_nameCapsule Is Nothing) Then
        Dim nbox As Drawing.RectangleF = Bounds
        nbox.Width -= 40
        m_nameCapsule = GH_Capsule.CreateTextCapsule(nbox, nbox, GH_Palette.Hidden, Owner.NickName)
      End If
      If (m_switchCapsule Is Nothing) Then
        Dim sbox As Drawing.RectangleF = Bounds
        sbox.X = sbox.Right - 40
        sbox.Width = 40
        m_switchCapsule = GH_Capsule.CreateCapsule(sbox, GH_Palette.Normal)
        m_switchCapsule.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render(ByVal canvas As Canvas.GH_Canvas, ByVal graphics As Drawing.Graphics, ByVal channel As Canvas.GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          ' Nothing is drawn when Bounds, widened by a margin of 10, is outside the viewport.
          If (canvas.Viewport.IsVisible(Bounds, 10) = False) Then Return
          If (m_nameCapsule Is Nothing) Then
            Tracing.Assert(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "ObjectBox is null")
            Return
          End If
          If (m_switchCapsule Is Nothing) Then
            Tracing.Assert(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "SwitchBox is null")
            Return
          End If

          m_nameCapsule.Render(graphics, Selected, Owner.Locked, True)
          m_switchCapsule.Render(graphics, Selected, Owner.Locked, False)

          ' At zoom 0.5 or below the True/False label is left out. Otherwise it is drawn 4 units
          ' right and 3 units down from the switch capsule's corner.
          If (canvas.Viewport.Zoom > 0.5) Then
            If (Owner.SwitchValue) Then
              graphics.DrawString("True", GH_FontServer.Standard, Drawing.Brushes.Black, m_switchCapsule.Box.X + 4, m_switchCapsule.Box.Y + 3)
            Else
              graphics.DrawString("False", GH_FontServer.Standard, Drawing.Brushes.Black, m_switchCapsule.Box.X + 4, m_switchCapsule.Box.Y + 3)
            End If
          End If
      End Select
    End Sub

  End Class
End Namespace
