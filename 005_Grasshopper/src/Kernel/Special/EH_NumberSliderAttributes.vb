' Lays out and draws a number slider on the canvas. It builds a black name box and a white slider
' box with an output grip, then draws a ticked rail, a grip marker placed by the slider value, and
' the formatted value beside the grip. The constructor binds the owner and calls Layout.
' ExpireLayout_Internal drops the two cached boxes, and Render_CreateUIObjects rebuilds any that
' are missing. Render_Internal uses both boxes without null checks, so they must already exist
' when it draws. RailGrip, RailBox and SliderBox are derived in that chain from ui_sliderbox.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  Partial Public Class EH_NumberSliderAttributes
    Inherits EH_Attributes

    '------------------------------------------------------------------------------------------------------
    ' Constants 
    '------------------------------------------------------------------------------------------------------
    Private Const SliderMinWidth As Int32 = 100

    '------------------------------------------------------------------------------------------------------
    ' Member Variables                                                                             
    '------------------------------------------------------------------------------------------------------
    Protected ui_sliderbox As RectangleF

    ''' <summary>
    ''' Cached drawing boxes, created only when null and cleared whenever the layout expires.
    ''' </summary>
    Protected r_namebox As EH_UI_Box
    Protected r_sliderbox As EH_UI_Box


    '------------------------------------------------------------------------------------------------------
    ' Constructor                                                                                    
    '------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal nOwner As EH_NumberSlider)
      If (nOwner Is Nothing) Then
        ASSERT(New Guid("{8EA078A7-661B-49c8-A544-013F4287AD39}"), "Attributes cannot be constructed with null BooleanSwitch object")
      End If

      m_Owner = CType(nOwner, EH_NumberSlider)

      ' Runs after m_Owner is assigned, so whatever Layout reads from the owner is already there.
      Layout()
    End Sub


    '------------------------------------------------------------------------------------------------------
    ' Public Properties                                                                           
    '------------------------------------------------------------------------------------------------------
    Public Overrides Function Duplicate() As IEH_Attributes
      ' The copy shares this instance's owner rather than getting a new slider, and then takes
      ' over the default attribute data.
      Dim dup_obj As New EH_NumberSliderAttributes(CType(m_Owner, EH_NumberSlider))
      dup_obj.CopyDefaultData(Me)
      Return dup_obj
    End Function

    ''' <summary>
    ''' The next Render_CreateUIObjects call rebuilds both boxes from the current content box,
    ''' SliderBox and owner nickname, so changes to those show up.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
      r_namebox = Nothing
      r_sliderbox = Nothing
    End Sub

    ''' <summary>
    ''' The slider only produces a value, so it offers no input grip.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property


    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal Value As IEH_DefinitionObject)
        If (Value Is Nothing) OrElse (Not TypeOf Value Is EH_NumberSlider) Then
          ASSERT(New Guid("{4D3AB7F8-F249-413f-A74E-562E103D3D4B}"), "Attribute owner object must be an EH_NumberSlider instance")
        End If

        m_Owner = CType(Value, EH_NumberSlider)
      End Set
    End Property


    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property


    Public ReadOnly Property RailBox() As RectangleF
      Get
        Dim box As RectangleF = SliderBox
        ' Shrinks the slider box by 10 units on the left and right and by 1 unit on the top and
        ' bottom. A 200 by 20 slider box gives a 180 by 18 rail.
        box.Inflate(-10, -1)
        Return box
      End Get
    End Property

    Public ReadOnly Property SliderBox() As RectangleF
      Get
        Return ui_sliderbox
      End Get
    End Property

    Public ReadOnly Property RailGrip() As PointF
      Get
        ' Gives the value's position between MinValue and MaxValue. For example, min 0, max 10 and
        ' value 2.5 give 0.25, and on a rail starting at x 10 with width 180 the grip sits at x
        ' 55.
        Dim factor As Single = CType((m_Owner.SliderValue - m_Owner.MinValue) / (m_Owner.MaxValue - m_Owner.MinValue), Single)

        ' Clamping to 0..1 pins an out-of-range value to the nearest end of the rail instead of
        ' drawing the grip outside it.
        If (factor < 0.0F) Then factor = 0.0F
        If (factor > 1.0F) Then factor = 1.0F

        Dim box As RectangleF = RailBox
        Dim x As Single = box.Left + (factor * box.Width)
        ' The grip is always vertically centred on the rail.
        Dim y As Single = box.Top + (0.5F * box.Height)

        Return New PointF(x, y)
      End Get
    End Property


    '------------------------------------------------------------------------------------------------------
    ' Public Methods                                                                               
    '------------------------------------------------------------------------------------------------------
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As Canvas.EH_Canvas)
      If (r_namebox Is Nothing) Then r_namebox = New EH_UI_Box(m_contentbox, EH_Box_Palette.Black, m_Owner.NickName, EH_FontServer.Standard, EH_Box_TextOrientation.Horizontal, 5.0F, 3)
      If (r_sliderbox Is Nothing) Then
        r_sliderbox = New EH_UI_Box(SliderBox, EH_Box_Palette.White, 5.0F, 3)
        ' The output grip sits at the height of OutputGrip.Y, on the slider box.
        r_sliderbox.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As Canvas.EH_Canvas, ByVal iChannel As Canvas.EH_CanvasChannel)
      Select Case iChannel
        Case EH_CanvasChannel.Objects
          r_namebox.RenderToDevice(iCanvas.Graphics, Selected, True)
          r_sliderbox.RenderToDevice(iCanvas.Graphics, Selected, False)

          ' The rail and the value text are skipped at zoom 0.5 or less, but the grip marker is
          ' always drawn.
          If (iCanvas.Viewport.Zoom > 0.5F) Then RenderSliderRail(iCanvas, iCanvas.Graphics)

          Dim sliderPt As PointF = RailGrip

          Dim grippath As New GraphicsPath
          Dim grippen As New Pen(Color.Black, 2.0F)
          ' Floating-point sliders get a 6 by 6 circle. Every other slider type gets a diamond
          ' with corners 3 units from the grip point.
          Select Case m_Owner.SliderType
            Case EH_NumberSlider.EH_NumberSliderType.FloatingPoint
              grippath.AddEllipse(sliderPt.X - 3.0F, sliderPt.Y - 3.0F, 6.0F, 6.0F)
            Case Else
              grippath.AddPolygon(New PointF() {New PointF(sliderPt.X, sliderPt.Y - 3.0F), _
                                                New PointF(sliderPt.X + 3.0F, sliderPt.Y), _
                                                New PointF(sliderPt.X, sliderPt.Y + 3.0F), _
                                                New PointF(sliderPt.X - 3.0F, sliderPt.Y)})
              grippath.CloseAllFigures()
          End Select
          iCanvas.Graphics.FillPath(Brushes.White, grippath)
          iCanvas.Graphics.DrawPath(grippen, grippath)
          grippath.Dispose() : grippen.Dispose()

          If (iCanvas.Viewport.Zoom > 0.5F) Then
            Dim text As String
            Select Case m_Owner.SliderType
              Case EH_NumberSlider.EH_NumberSliderType.FloatingPoint
                ' Digits sets the number of fixed decimals. With Digits 3 and value 1.5 the format
                ' is "{0:0.000}", which gives "1.500".
                Dim format As String = New String("0"c, m_Owner.Digits)
                text = String.Format("{0:0." & format & "}", m_Owner.SliderValue)
              Case Else
                text = String.Format("{0}", m_Owner.SliderValue)
            End Select

            Dim textsize As SizeF = EH_FontServer.MeasureString(text, EH_FontServer.Standard)
            ' ClearType is used only at exactly 100% zoom. Any other zoom uses anti-aliasing.
            If (iCanvas.Viewport.Zoom = 1.0F) Then
              iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
            Else
              iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
            End If
            ' When the grip is past the middle of the slider box, the text goes 5 units to its
            ' left, otherwise 5 units to its right. This keeps the label over the wider part of
            ' the box.
            If (sliderPt.X - ui_sliderbox.X) > (0.5F * ui_sliderbox.Width) Then
              iCanvas.Graphics.DrawString(text, EH_FontServer.Standard, Brushes.Black, sliderPt.X - (textsize.Width + 5.0F), sliderPt.Y - (0.5F * textsize.Height))
            Else
              iCanvas.Graphics.DrawString(text, EH_FontServer.Standard, Brushes.Black, sliderPt.X + 5.0F, sliderPt.Y - (0.5F * textsize.Height))
            End If
            ' Set back to ClearType whichever hint was used above.
            iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
          End If
      End Select
    End Sub

    '------------------------------------------------------------------------------------------------------
    ' Private Methods                                                                              
    '------------------------------------------------------------------------------------------------------

    Protected Sub RenderSliderRail(ByVal iCanvas As EH_Canvas, ByVal Graphics As Graphics)

      Dim rail As RectangleF = RailBox

      ' This always works out to 20 for a non-zero width. A rail 180 wide yields 20.
      Dim ticksize As Single = rail.Width / (rail.Width / 20.0F)
      Dim refpen As New Pen(Color.FromArgb(30, Color.Black), 1.0F)
      ' Turning smoothing off keeps the one-unit tick and outline lines crisp.
      Graphics.SmoothingMode = SmoothingMode.None
      Dim x As Single
      ' Ticks start one step in and stop half a step before the right end, so no tick lands on
      ' either end line. A rail 180 wide gets 8 ticks, at offsets 20 to 160.
      For x = rail.Left + ticksize To rail.Right - (0.5F * ticksize) Step ticksize
        Graphics.DrawLine(refpen, x, rail.Top, x, rail.Bottom)
      Next
      refpen.Dispose()

      ' The translucent hatch is drawn over the ticks so that they show faintly through it.
      Dim hatch_brush As New HatchBrush(HatchStyle.DarkUpwardDiagonal, Color.FromArgb(50, Color.White), Color.Transparent)
      Graphics.FillRectangle(hatch_brush, rail)
      hatch_brush.Dispose()

      Dim outline_pen As New Pen(Color.FromArgb(50, Color.Black), 1.0F)

      ' The rail is drawn as a centre line plus vertical end stops at both edges.
      Dim y As Single = rail.Top + (0.5F * rail.Height)
      Graphics.DrawLine(outline_pen, rail.Left, y, rail.Right, y)
      Graphics.DrawLine(outline_pen, rail.Left, rail.Top, rail.Left, rail.Bottom)
      Graphics.DrawLine(outline_pen, rail.Right, rail.Top, rail.Right, rail.Bottom)

      outline_pen.Dispose()
      ' Leaves smoothing at HighQuality, not at whatever mode was set before this method ran.
      Graphics.SmoothingMode = SmoothingMode.HighQuality
    End Sub
  End Class

End Namespace
