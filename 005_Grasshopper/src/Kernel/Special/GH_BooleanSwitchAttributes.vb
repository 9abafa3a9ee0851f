' The attributes draw a boolean switch as two capsules side by side: a text capsule with the
' owner's nickname, and a fixed-width switch capsule on the right that carries the output grip and
' the True/False label. Both capsules are cached. Expiring the layout disposes them, and the next
' render on the First channel rebuilds them from the bounding box. A left double-click flips the
' owner's value, expires the layout and the owner's solution, and requests a redraw.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Defines a properly constructed instance of GH_Attributes for GH_BooleanSwitch objects.
  ''' </summary>
  Partial Public Class GH_BooleanSwitchAttributes
    Inherits GH_Attributes

#Region "members"
    ''' <summary>
    ''' Canvas width reserved at the right edge of the bounding box for the switch capsule, while
    ''' the text capsule gets the rest. For example, a box at X=0 that is 100 wide gives a 60-wide
    ''' text capsule and a switch spanning 60 to 100.
    ''' </summary>
    Private Const SwitchWidth As Integer = 40
    'Rendering Members
    Protected r_objectbox As GH_Capsule
    Protected r_switchbox As GH_Capsule
#End Region

#Region "constructors"
    Public Sub New(ByVal nOwner As GH_BooleanSwitch)
      If nOwner Is Nothing Then
        Dim id As New Guid("{9E745A17-395E-402b-A957-C80F450D6305}")
        Global_Proc.ASSERT(id, "Attributes cannot be constructed with null BooleanSwitch object")
      End If
      m_owner = nOwner
      ' Runs Layout_Internal at once, because a new instance starts with its layout expired.
      Layout()
    End Sub
#End Region

#Region "layout"
    Protected Overrides Sub ExpireLayout_Internal()
      ' Clearing the capsules makes Render_CreateUIObjects build new ones from the current
      ' bounding box on the next First-channel render.
      If r_objectbox IsNot Nothing Then r_objectbox.Dispose() : r_objectbox = Nothing
      If r_switchbox IsNot Nothing Then r_switchbox.Dispose() : r_switchbox = Nothing
    End Sub
#End Region

#Region "public properties"
    ''' <summary>
    ''' Hides the input grip, so the switch shows only an output grip.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property Owner() As IGH_DocumentObject
      Get
        Return m_owner
      End Get
    End Property
    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "object responses"
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Select Case (e.Button)
        Case Windows.Forms.MouseButtons.Left
          ' The undo record is taken before the value flips.
          Owner.RecordUndoEvent("Switch Toggle")
          Me.m_owner.SwitchValue = (Not Me.m_owner.SwitchValue)
          ExpireLayout()
          Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        Case Else
          Return GH_ObjectResponse.Ignore
      End Select
    End Function
#End Region

#Region "rendering"
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)
      If r_objectbox Is Nothing Then
        Dim uBox As RectangleF = Me.m_boundingbox
        uBox.Width -= SwitchWidth
        ' The text capsule is the bounding box narrowed by SwitchWidth from its right side.
        Me.r_objectbox = GH_Capsule.CreateTextCapsule(uBox, uBox, GH_Palette.Hidden, Me.m_owner.NickName)
      End If
      If r_switchbox Is Nothing Then
        Dim uBox As RectangleF = Me.m_boundingbox
        uBox.X = uBox.Right - SwitchWidth
        uBox.Width = SwitchWidth
        Me.r_switchbox = GH_Capsule.CreateCapsule(uBox, GH_Palette.Normal)
        ' The grip sits at OutputGrip's Y, which is the vertical middle of the bounding box.
        Me.r_switchbox.AddOutputGrip(Me.OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)
      Select Case iChannel
        Case GH_CanvasChannel.Objects
          ' Skips drawing when the bounding box, padded by 10, lies outside the viewport.
          If Not iCanvas.Viewport.IsVisible(Me.BoundingBox, 10) Then Exit Sub

          If r_objectbox Is Nothing Then Global_Proc.ASSERT(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "ObjectBox is null") : Return
          If r_switchbox Is Nothing Then Global_Proc.ASSERT(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "SwitchBox is null") : Return
          r_objectbox.Render(iCanvas.Graphics, Me.Selected, Me.m_owner.Locked, True)
          r_switchbox.Render(iCanvas.Graphics, Me.Selected, Me.m_owner.Locked, False)

          ' The True/False label is drawn only when zoom exceeds 0.4, and the capsules are drawn
          ' at any zoom.
          If (iCanvas.Viewport.Zoom > 0.4) Then
            If Me.m_owner.SwitchValue Then
              iCanvas.Graphics.DrawString("True", GH_FontServer.Standard, Brushes.Black, (r_switchbox.Box.X + 4), (r_switchbox.Box.Y + 3))
            Else
              iCanvas.Graphics.DrawString("False", GH_FontServer.Standard, Brushes.Black, (r_switchbox.Box.X + 4), (r_switchbox.Box.Y + 3))
            End If
          End If
      End Select
    End Sub
#End Region

  End Class
End Namespace
