' Defines the state tags for six text-query modes: Contains, Starts With, Ends With, Equals,
' Wildcards and Regular Expression. Each tag supplies a display name, a one-sentence description
' and a 16x16 context-menu icon. The first three also draw their own symbol by handing their
' private RenderSymbol to the inherited RenderTagBlankIcon. Each symbol is a grey letter "A"
' inside a frame whose shape shows the mode: a closed rounded box for Contains, a bracket open on
' the right for Starts With, and a bracket open on the left for Ends With.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports My.Resources
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' The mode where the text may occur anywhere, drawn as a fully closed frame around the letter.
  ''' </summary>
  Friend Class GH_StateTag_Contains
    Inherits GH_StateTag

    Public Sub New()
      ' Do nothing.
    End Sub

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Contains"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for an occurrence with provided text."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Contains_16x16
      End Get
    End Property

    Public Overrides Sub Render(graphics As Graphics)
      ' RenderSymbol has the (Graphics, Double) shape that RenderTagBlankIcon takes as its drawing
      ' callback.
      Me.RenderTagBlankIcon(graphics, AddressOf RenderSymbol)
    End Sub

    Private Sub RenderSymbol(ByVal graphics As Graphics, ByVal alpha As Double)
      ' Alpha only decides whether anything is drawn at all, because every colour below is a fixed
      ' opaque grey. For example, alpha 5 gives 0.8 * 5 = 4, so the method returns early, while
      ' alpha 10 gives 8 and the symbol is drawn.
      Dim alpha1 As Integer = Convert.ToInt32(alpha * 0.2)
      Dim alpha2 As Integer = Convert.ToInt32(alpha * 0.8)
      If alpha2 < 5 Then Return

      ' Rectangle is a value type, so these edits change only the local copy and leave Stage as it
      ' is. If Stage were 16 by 16 at (0,0), shrinking by one gives 15 by 15, and Inflate(-3,-3)
      ' then leaves (3,3) with size 9 by 9.
      Dim rect As Rectangle = Stage
      rect.Width -= 1
      rect.Height -= 1
      rect.Inflate(-3, -3)

      ' A rounded rectangle with a 1.5 corner radius that is closed on all four sides, so the
      ' frame has no open end.
      Dim path As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(rect, 1.5F)
      Dim pen As Pen = New Pen(Color.FromArgb(85, 85, 85), 1.0F)

      graphics.DrawPath(pen, path)

      ' A UiScale of zero or less is treated as 1 so that the division below can neither fail nor
      ' go negative.
      Dim scale As Single = If(GH_GraphicsUtil.UiScale <= 0, 1.0F, GH_GraphicsUtil.UiScale)
      ' The font shrinks as the scale grows, for example 7 / 2 = 3.5 at a UiScale of 2.
      Dim font_size As Single = 7.0F / scale
      Dim font As Font = GH_FontServer.NewFont("Times New Roman", font_size, FontStyle.Bold)

      ' The letter is centred on a fixed offset from the corner of Stage, not of the shrunken
      ' rect, so it keeps its place whatever the frame does.
      GH_GraphicsUtil.RenderCenteredText(graphics, "A", font, Color.FromArgb(85, 85, 85), New PointF(Stage.X + 7.5F, Stage.Y + 8.0F))

      ' The pen and the path are the only objects released here.
      pen.Dispose()
      path.Dispose()
    End Sub

  End Class

  ''' <summary>
  ''' The mode where the text must occur at the start, drawn as a frame that is open on its right
  ''' side.
  ''' </summary>
  Friend Class GH_StateTag_StartsWith
    Inherits GH_StateTag

    Public Sub New()
      ' Do nothing.
    End Sub

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Starts With"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for an occurrence at start with provided text."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_StartsWith_16x16
      End Get
    End Property

    Public Overrides Sub Render(graphics As Graphics)
      Me.RenderTagBlankIcon(graphics, AddressOf RenderSymbol)
    End Sub

    Private Sub RenderSymbol(graphics As Graphics, alpha As Double)
      Dim alpha1 As Integer = Convert.ToInt32(alpha * 0.2)
      Dim alpha2 As Integer = Convert.ToInt32(alpha * 0.8)
      If alpha2 < 5 Then Return

      Dim rect As Rectangle = Stage
      rect.Width -= 1
      rect.Height -= 1
      rect.Inflate(-3, -3)

      Dim path As GraphicsPath = New GraphicsPath()
      ' All four corner radii are 1.5, but only the two left corners get arcs here; the others
      ' only trim the ends of the straight lines.
      Dim cnw As Single = 1.5F
      Dim cne As Single = 1.5F
      Dim cse As Single = 1.5F
      Dim csw As Single = 1.5F

      ' An arc is laid out by its bounding square, so its diameter is twice the radius: 3.
      Dim dnw As Single = 2.0F * cnw
      Dim dsw As Single = 2.0F * csw

      ' The diameter is clamped to the rect's width and height so that an arc can never be wider
      ' than the frame, for example 2 when rect is only 2 high.
      dnw = Math.Min(Math.Min(dnw, CType(rect.Width, Single)), CType(rect.Height, Single))
      dsw = Math.Min(Math.Min(dsw, CType(rect.Width, Single)), CType(rect.Height, Single))

      ' The path runs along the bottom edge from right to left, around the lower-left corner, up
      ' the left side, around the upper-left corner and along the top. GraphicsPath joins each
      ' piece to the last one, and because the figure is never closed, the right side stays open.
      path.AddLine(rect.Right - cne, rect.Bottom, rect.Left + csw, rect.Bottom)
      path.AddArc(rect.Left, rect.Bottom - dsw, dsw, dsw, 90.0F, 90.0F)
      path.AddLine(rect.Left, rect.Bottom - cse, rect.Left, rect.Top + cnw)
      path.AddArc(rect.Left, rect.Top, dnw, dnw, 180.0F, 90.0F)
      path.AddLine(rect.Left + cnw, rect.Top, rect.Right - cne, rect.Top)

      Dim pen As Pen = New Pen(Color.FromArgb(85, 85, 85), 1.0F)

      graphics.DrawPath(pen, path)
      ' The path is released as soon as it has been drawn; the pen is released only after the
      ' text.
      path.Dispose()

      Dim scale As Single = If(GH_GraphicsUtil.UiScale <= 0, 1.0F, GH_GraphicsUtil.UiScale)
      Dim font_size As Single = 7.0F / scale
      Dim font As Font = GH_FontServer.NewFont("Times New Roman", font_size, FontStyle.Bold)

      GH_GraphicsUtil.RenderCenteredText(graphics, "A", font, Color.FromArgb(85, 85, 85), New PointF(Stage.X + 7.5F, Stage.Y + 8.0F))

      pen.Dispose()
    End Sub

  End Class

  ''' <summary>
  ''' The mode where the text must occur at the end, drawn as a frame that is open on its left side.
  ''' </summary>
  Friend Class GH_StateTag_EndsWith
    Inherits GH_StateTag

    Public Sub New()
      ' Do nothing.
    End Sub

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Ends With"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for an occurrence at end with provided text."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_EndsWith_16x16
      End Get
    End Property

    Public Overrides Sub Render(graphics As Graphics)
      Me.RenderTagBlankIcon(graphics, AddressOf RenderSymbol)
    End Sub

    Private Sub RenderSymbol(graphics As Graphics, alpha As Double)
      Dim alpha1 As Integer = Convert.ToInt32(alpha * 0.2)
      Dim alpha2 As Integer = Convert.ToInt32(alpha * 0.8)
      If alpha2 < 5 Then Return

      Dim rect As Rectangle = Stage
      rect.Width -= 1
      rect.Height -= 1
      rect.Inflate(-3, -3)

      Dim path As GraphicsPath = New GraphicsPath()
      Dim cnw As Single = 1.5F
      Dim cne As Single = 1.5F
      Dim cse As Single = 1.5F
      Dim csw As Single = 1.5F

      ' Only the two right corners get arcs here, with the same doubled and clamped diameter as in
      ' Starts With.
      Dim dne As Single = 2.0F * cne
      Dim dse As Single = 2.0F * cse

      dne = Math.Min(Math.Min(dne, CType(rect.Width, Single)), CType(rect.Height, Single))
      dse = Math.Min(Math.Min(dse, CType(rect.Width, Single)), CType(rect.Height, Single))

      ' The path runs along the top edge, around the upper-right corner at 270 degrees, down the
      ' right side, around the lower-right corner starting at 0 degrees, and back along the
      ' bottom. With the figure left open, the left side stays open.
      path.AddLine(rect.Left + cnw, rect.Top, rect.Right - cne, rect.Top)
      path.AddArc(rect.Right - dne, rect.Top, dne, dne, 270.0F, 90.0F)
      path.AddLine(rect.Right, rect.Top + cne, rect.Right, rect.Bottom - cse)
      path.AddArc(rect.Right - dse, rect.Bottom - dse, dse, dse, 0.0F, 90.0F)
      path.AddLine(rect.Right - cne, rect.Bottom, rect.Left + csw, rect.Bottom)

      Dim pen As Pen = New Pen(Color.FromArgb(85, 85, 85), 1.0F)

      graphics.DrawPath(pen, path)
      path.Dispose()

      Dim scale As Single = If(GH_GraphicsUtil.UiScale <= 0, 1.0F, GH_GraphicsUtil.UiScale)
      Dim font_size As Single = 7.0F / scale
      Dim font As Font = GH_FontServer.NewFont("Times New Roman", font_size, FontStyle.Bold)

      GH_GraphicsUtil.RenderCenteredText(graphics, "A", font, Color.FromArgb(85, 85, 85), New PointF(Stage.X + 7.5F, Stage.Y + 8.0F))

      pen.Dispose()
    End Sub

  End Class

  ''' <summary>
  ''' Tag for the "equals" mode: the whole text must equal the pattern.
  ''' </summary>
  Friend Class GH_StateTag_Equals
    Inherits GH_StateTag

    ''' <summary>
    ''' Equals, Wildcards and Regular Expression declare no constructor and no Render override, so
    ''' they use the default constructor and GH_StateTag's own Render.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Equals"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for an exact match with provided text."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Equals_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag for the "wildcards" mode: the text must match a pattern with * and ? characters.
  ''' </summary>
  Friend Class GH_StateTag_Wildcards
    Inherits GH_StateTag

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Wildcards"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for a match with provided wildcard pattern."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Wildcards_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag for the "regular expression" mode.
  ''' </summary>
  Friend Class GH_StateTag_Regex
    Inherits GH_StateTag

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Regular Expression"
      End Get
    End Property

    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data will be queried for a match with provided regular expression."
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Regex_16x16
      End Get
    End Property
  End Class

End Namespace
