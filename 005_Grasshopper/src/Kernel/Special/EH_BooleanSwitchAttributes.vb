' Lays out and draws a boolean switch on the canvas. The bounding box is split into a black name
' box on the left and a white box 40 units wide on the right, which carries the output grip and
' shows True or False. Both boxes are built lazily in Render_CreateUIObjects and dropped by
' ExpireLayout_Internal, so the next render rebuilds them from the current bounding box.
' Render_Internal expects both boxes to exist.
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.Kernel.Special
Public Class EH_BooleanSwitchAttributes
    Inherits EH_Attributes

    Private Const SwitchWidth As Integer = 40
    Protected r_objectbox, r_switchbox As EH_UI_Box

#Region "Construction/Destruction"
    Public Sub New(ByVal nOwner As EH_BooleanSwitch)
        If nOwner Is Nothing Then ASSERT_Util.ASSERT(New Guid("{9E745A17-395E-402b-A957-C80F450D6305}"), "Attributes cannot be constructed with null BooleanSwitch object")
        Me.m_Owner = nOwner
        Layout()
    End Sub
    Public Overrides Function Duplicate() As IEH_Attributes
        ' The clone shares this instance's owner; everything else comes from CopyDefaultData.
        Dim myclone As New EH_BooleanSwitchAttributes(Me.m_Owner)
        myclone.CopyDefaultData(Me)
        Return myclone
    End Function
#End Region

#Region "Rendering"
    Protected Overrides Sub ExpireLayout_Internal()
        Me.r_objectbox = Nothing
        Me.r_switchbox = Nothing
    End Sub
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GUI.Canvas.EH_Canvas)
        If Me.r_objectbox Is Nothing Then
            ' Example: a bounding box at X 0 with width 120 gives a name box 80 wide and a switch
            ' box starting at X 80 with width 40.
            Dim R As RectangleF = Me.m_boundingbox
            R.Width -= SwitchWidth
            Me.r_objectbox = New EH_UI_Box(R, EH_Box_Palette.Black, Me.m_Owner.NickName, EH_FontServer.Standard, EH_Box_TextOrientation.Horizontal, 5, 3)
        End If
        If Me.r_switchbox Is Nothing Then
            Dim R As RectangleF = Me.m_boundingbox
            R.X = R.Right - SwitchWidth
            R.Width = SwitchWidth
            Me.r_switchbox = New EH_UI_Box(R, EH_Box_Palette.White, 5, 3)
            ' The only grip: the output sits on the switch box at OutputGrip.Y.
            Me.r_switchbox.AddOutputGrip(OutputGrip.Y)
        End If
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As GUI.Canvas.EH_Canvas, ByVal iChannel As GUI.Canvas.EH_CanvasChannel)
        Select Case iChannel
            Case EH_CanvasChannel.Objects
                ' If either box is missing, the assertion is raised and nothing is drawn in this
                ' pass.
                If Me.r_objectbox Is Nothing Then ASSERT_Util.ASSERT(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "ObjectBox is null") : Return
                If Me.r_switchbox Is Nothing Then ASSERT_Util.ASSERT(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "SwitchBox is null") : Return

                Me.r_objectbox.RenderToDevice(iCanvas.Graphics, Me.Selected, True)
                Me.r_switchbox.RenderToDevice(iCanvas.Graphics, Me.Selected, False)
                ' Label text is skipped at zoom 0.4 and below. Otherwise it is drawn 4 units right
                ' of and 3 units below the switch box corner.
                If iCanvas.Viewport.Zoom > 0.4 Then
                    If DirectCast(Me.m_Owner, EH_BooleanSwitch).SwitchValue Then
                        iCanvas.Graphics.DrawString("True", EH_FontServer.Standard, System.Drawing.Brushes.Black, Me.r_switchbox.Box.X + 4, Me.r_switchbox.Box.Y + 3)
                    Else
                        iCanvas.Graphics.DrawString("False", EH_FontServer.Standard, System.Drawing.Brushes.Black, Me.r_switchbox.Box.X + 4, Me.r_switchbox.Box.Y + 3)
                    End If
                End If
        End Select
    End Sub

#End Region

#Region "Interaction"
    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The switch takes no input; the only grip is the output added to the switch box.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Properties"
    Public Overrides Property Owner() As IEH_DefinitionObject
        Get
            Return Me.m_Owner
        End Get
        Set(ByVal value As IEH_DefinitionObject)
            ' Anything other than an EH_BooleanSwitch raises an assertion, since Render_Internal
            ' casts the owner to EH_BooleanSwitch to read SwitchValue.
            If value Is Nothing OrElse (TypeOf value Is EH_BooleanSwitch) = False Then ASSERT_Util.ASSERT(New Guid("{F0643D48-EEDE-47eb-B50E-B7733045FBCA}"), "Attribute owner object must be an EH_BooleanSwitch instance")
            Me.m_Owner = value
        End Set
    End Property

#End Region

End Class
End Namespace
