Imports System

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.Kernel.Attributes

''' <summary>
''' Attributes for a parameter that sits alone on the canvas. They draw it as a box with one input
''' grip and one output grip, coloured by the owner's runtime message level, and they draw the wires
''' that come in from its sources.
''' </summary>
Public Class EH_FloatingParamAttributes
  Inherits EH_Attributes

  ''' <summary>
  ''' A null param is only asserted, not rejected. It is still stored, and the layout is built at
  ''' once.
  ''' </summary>
  Public Sub New(ByVal nParam As IEH_Param)
    If nParam Is Nothing Then
      ASSERT_Util.ASSERT(New Guid("{3E75B67E-555C-41b7-828A-F6597FF9D0FA}"), "Instance constructed with Null reference")
    End If

    Me.m_Owner = nParam
    Me.Layout()
  End Sub

  ''' <summary>
  ''' The copy gets the same owner instance as this one, so both attributes point to one param.
  ''' CopyDefaultData then carries over the base-class data.
  ''' </summary>
  Public Overrides Function Duplicate() As IEH_Attributes
    Dim att As EH_FloatingParamAttributes = New EH_FloatingParamAttributes(Me.m_Owner)
    att.CopyDefaultData(Me)
    Return att
  End Function

  Public Overrides Property Owner() As IEH_DefinitionObject
    Get
      Return Me.m_Owner
    End Get
    Set(ByVal value As IEH_DefinitionObject)
      ' A null value, or one that is not an IEH_Param, only raises an assert here. A non-param
      ' value then also fails the DirectCast that follows.
      If value Is Nothing OrElse Not TypeOf (value) Is IEH_Param Then
        ASSERT_Util.ASSERT(New Guid("{F2F17284-B93B-4bcf-9DB1-A5F5E2EC069F}"), "A faulty Type was provided")
      End If

      Me.m_Owner = DirectCast(value, IEH_Param)
      Me.ExpireLayout()
    End Set
  End Property

  ''' <summary>
  ''' The owner's nickname is used as the path name.
  ''' </summary>
  Public Overrides ReadOnly Property PathName() As String
    Get
      Return Me.m_Owner.NickName
    End Get
  End Property

  Protected m_Owner As IEH_Param

#Region "Layout & Render"
  ''' <summary>
  ''' Expiring the layout only drops the cached box. GenerateUIData rebuilds it on the next
  ''' Objects-channel render.
  ''' </summary>
  Protected Overrides Sub ExpireLayout_Internal()
    Me.render_parambox = Nothing
  End Sub

  ''' <summary>
  ''' Builds the box lazily from m_boundingbox. Once the box is cached this returns early, so a new
  ''' nickname, message level or bounds shows only after the layout expires.
  ''' </summary>
  Protected Sub GenerateUIData()
    If Not Me.render_parambox Is Nothing Then Exit Sub

    Dim palette As EH_Box_Palette
    ' At Blank level the colour follows the display mode: White in icon mode, Black otherwise.
    ' Warning and Error levels each get their own palette.
    Select Case CType(m_Owner, IEH_ActiveObject).RuntimeMessageLevel
      Case EH_RuntimeMessageLevel.Blank
        If Me.Owner.IconDisplayMode = EH_IconDisplayMode.icon Then
          palette = EH_Box_Palette.White
        Else
          palette = EH_Box_Palette.Black
        End If
      Case EH_RuntimeMessageLevel.Warning
        palette = EH_Box_Palette.Warning
      Case EH_RuntimeMessageLevel.Error
        palette = EH_Box_Palette.Error
    End Select

    ' Grips are placed at the Y of this object's input and output grips so that wires meet the box
    ' edge.
    Me.render_parambox = New EH_UI_Box(Me.m_boundingbox, palette, Me.m_Owner.NickName, EH_FontServer.Standard, EH_Box_TextOrientation.Horizontal, 8, 3)
    Me.render_parambox.AddInputGrip(InputGrip.Y)
    Me.render_parambox.AddOutputGrip(Me.OutputGrip.Y)
  End Sub

  ''' <summary>
  ''' Wires are drawn in the First channel and the box in the Objects channel, so the two are
  ''' painted in separate passes.
  ''' </summary>
  Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
    Select Case iChannel
      Case EH_CanvasChannel.First
        ' Wires are drawn only when the owner has at least one source.
        If Me.m_Owner.SourceCount > 0 Then Me.RenderConnections(iCanvas.Painter, Me.m_Owner.Sources)

      Case EH_CanvasChannel.Objects
        ' The box is built before the visibility test, so it exists even when the param is off
        ' screen.
        Me.GenerateUIData()

        If iCanvas.Viewport.IsVisible(Me.m_boundingbox, 10) Then
          ' In icon mode the box is drawn with a final argument of False and an icon is painted
          ' into it. Without an owner icon, the default black icon is used with SrcAtop; otherwise
          ' the owner's icon is used with SrcAnd. The text mode passes True instead.
          If Me.Owner.IconDisplayMode = EH_IconDisplayMode.icon Then
            Me.render_parambox.RenderToDevice(iCanvas.Graphics, Me.Selected, Me.m_Owner.PreviewGeometry, False)
            If Me.m_Owner.Icon_24x24 Is Nothing Then
              Me.render_parambox.RenderIconInBox(My.Resources.Resources.Default_24x24_BlackIcon, iCanvas.Graphics, Drawing2D.InterpolationMode.HighQualityBicubic, 0.5, 0, EH_DrawMode.SrcAtop)
            Else
              Me.render_parambox.RenderIconInBox(Me.Owner.Icon_24x24, iCanvas.Graphics, Drawing2D.InterpolationMode.HighQualityBicubic, 0.5, 0, EH_DrawMode.SrcAnd)
            End If
          Else
            Me.render_parambox.RenderToDevice(iCanvas.Graphics, Me.Selected, m_Owner.PreviewGeometry, True)
          End If
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Cached box. Nothing means it must be rebuilt.
  ''' </summary>
  Protected render_parambox As EH_UI_Box
#End Region

End Class

End Namespace
