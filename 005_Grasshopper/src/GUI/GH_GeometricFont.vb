' Draws tiny stroked glyphs for digits, dash, semicolon and braces, used to render numbers and
' GH_Path text. Each CharX property builds a fresh GraphicsPath in a glyph space where y runs from
' -3 to +3 around the baseline position. A DrawX method moves that path to the target position,
' strokes it with a default-width pen and then disposes it. DrawPath and DrawNumber walk a string,
' draw each known symbol and advance the pen by a spacing looked up in a kerning table that is
' built on first use.
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.GUI

  ''' <summary>
  ''' GH_GeometricFont is a font of path definitions for digits 0 .. 9 in a
  ''' 5 x 3 font. The design space is 5 units high and 3 units wide, which is
  ''' why the kerning table should have an inter-symbol kerning value of 5
  ''' (though, not necessarily for inter-number kerning).
  ''' </summary>
  Public NotInheritable Class GH_GeometricFont

    ''' <summary>
    ''' Kerning table shared by all calls, created lazily by KernTable() and then reused.
    ''' </summary>
    Private Shared m_table As GH_KernTable

    ''' <summary>
    ''' Width and half-height of every digit; each digit is two stacked 3 x 3 cells, one spanning y
    ''' -3..0 and one spanning y 0..3.
    ''' </summary>
    Private Const diameter As Int32 = 3
    Private Sub New()
    End Sub

#Region "Geometric definitions"
    ''' <summary>
    ''' Oval zero. The upper arc sweeps over the top from (0,-1.5) to (3,-1.5), the figure joins to
    ''' the lower arc at (3,1.5), and CloseFigure draws the left side from (0,1.5) back up to
    ''' (0,-1.5), giving a 3 x 6 outline.
    ''' </summary>
    Public Shared ReadOnly Property Char0() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddArc(0, -diameter, diameter, diameter, 180.0F, 180.0F)
        gp.AddArc(0, 0, diameter, diameter, 0.0F, 180.0F)
        gp.CloseFigure()
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' Flag from (0,-2) to the top (1,-3), then a stem down to (1,3).
    ''' </summary>
    Public Shared ReadOnly Property Char1() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddLines(New Point() {New Point(0, -2), _
                                 New Point(1, -diameter), _
                                 New Point(1, diameter)})
        ' StartFigure keeps the base serif from being joined to the bottom of the stem by an extra
        ' line.
        gp.StartFigure()
        gp.AddLine(0, diameter, 2, diameter)
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property Char2() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        ' A 225 degree sweep ends on the lower right of the top circle, about 45 degrees below
        ' horizontal. The following AddLine is joined to that point, so the diagonal and the base
        ' are one figure.
        gp.AddArc(0, -diameter, diameter, diameter, 180.0F, 225.0F)
        gp.AddLine(0, diameter, diameter, diameter)
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property Char3() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        ' The top arc ends at 90 degrees, the bottom of the top circle at (1.5,0). The bottom arc
        ' starts at 270 degrees, the top of its own circle, which is the same point, so the two
        ' bowls meet without a gap.
        gp.AddArc(0, -diameter, diameter, diameter, 180.0F, 270.0F)
        gp.AddArc(0, 0, diameter, diameter, 270.0F, 270.0F)
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property Char4() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        ' Stem from (3,3) up to (3,-3), diagonal down to (0,1), then the crossbar out to x = 4,
        ' one unit past the normal glyph width.
        gp.AddLines(New Point() {New Point(diameter, diameter), _
                                 New Point(diameter, -diameter), _
                                 New Point(0, 1), _
                                 New Point(diameter + 1, 1)})
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property Char5() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddLines(New Point() {New Point(diameter, -diameter), _
                                 New Point(0, -diameter), _
                                 New Point(0, 0)})
        ' Both bowl arcs skip 15 degrees at their open ends so the curve starts slightly right of
        ' the vertical stroke it continues from.
        gp.AddArc(0, -1, diameter, diameter, 180.0F + 15.0F, 180.0F - 15.0F)
        gp.AddArc(0, 0, diameter, diameter, 0.0F, 180.0F - 15.0F)
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' A closed circle in the lower cell plus an open Bezier stem. VB's / is floating division, so
    ''' diameter / 2 is 1.5, not 1.
    ''' </summary>
    Public Shared ReadOnly Property Char6() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddEllipse(0, 0, diameter, diameter)
        gp.StartFigure()
        ' The stem starts at the left middle of the circle (0,1.5) and curves up to (2,-3), the
        ' top of the glyph.
        gp.AddBezier(New PointF(0, diameter / 2),
                     New PointF(0, -diameter / 6),
                     New PointF(diameter / 6, -2),
                     New PointF(2 * diameter / 3, -diameter))
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' Top bar from (0,-3) to (3,-3), then a diagonal down to (1,3).
    ''' </summary>
    Public Shared ReadOnly Property Char7() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddLines(New PointF() {New PointF(0, -diameter),
                                  New PointF(diameter, -diameter),
                                  New PointF(1, diameter)})
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' StartFigure makes the two circles separate closed figures stacked at y -3..0 and 0..3.
    ''' </summary>
    Public Shared ReadOnly Property Char8() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddEllipse(0, -diameter, diameter, diameter)
        gp.StartFigure()
        gp.AddEllipse(0, 0, diameter, diameter)
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property Char9() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddEllipse(0, -diameter, diameter, diameter)
        gp.StartFigure()
        ' Mirror of the six: the tail leaves the right middle of the top circle at (3,-1.5) and
        ' ends at (1,3). 2.5F * diameter / 3 evaluates to 2.5.
        gp.AddBezier(New PointF(diameter, -diameter / 2),
                     New PointF(diameter, diameter / 6),
                     New PointF(2.5F * diameter / 3, 2),
                     New PointF(1, 3))
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' Dash at baseline height, two units long.
    ''' </summary>
    Public Shared ReadOnly Property CharDash() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddLine(0, 0, 2, 0)
        Return gp
      End Get
    End Property
    Public Shared ReadOnly Property CharSemiColon() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        ' A 0.05 unit segment that, stroked with the round caps DrawSemiColon gets, appears as a
        ' dot.
        gp.AddLine(1.0F, -1.0F, 1.0F, -0.95F)
        gp.StartFigure()
        gp.AddLine(1, 2, 1, 3)
        ' Tail below the baseline: a short vertical from (1,2) to (1,3) then a quarter arc curling
        ' left.
        gp.AddArc(-1, 2, 2, 2, 0.0F, 90.0F)
        Return gp
      End Get
    End Property
    ''' <summary>
    ''' Four quarter arcs of 3 x 3 circles form a brace spanning y -4..4, one unit taller than a
    ''' digit at each end. The negative sweeps reverse the arc direction so consecutive arcs join
    ''' end to start.
    ''' </summary>
    Public Shared ReadOnly Property CharBracketOpen() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddArc(1, -4, 3, 3, 270.0F, -90.0F)
        gp.AddArc(-2, -3, 3, 3, 0.0F, 90.0F)
        gp.AddArc(-2, 0, 3, 3, 270.0F, 90.0F)
        gp.AddArc(1, 1, 3, 3, 180.0F, -90.0F)
        Return gp
      End Get
    End Property

    ''' <summary>
    ''' Mirror image of CharBracketOpen, built the same way.
    ''' </summary>
    Public Shared ReadOnly Property CharBracketClose() As GraphicsPath
      Get
        Dim gp As New GraphicsPath
        gp.AddArc(-2, -4, 3, 3, 270.0F, 90.0F)
        gp.AddArc(1, -3, 3, 3, 180.0F, -90.0F)
        gp.AddArc(1, 0, 3, 3, 270.0F, -90.0F)
        gp.AddArc(-2, 1, 3, 3, 0.0F, 90.0F)
        Return gp
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Each DrawN fetches a new path from its property because DrawX transforms and disposes the
    ''' path it receives.
    ''' </summary>
    Public Shared Sub Draw0(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char0, position)
    End Sub
    Public Shared Sub Draw1(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char1, position)
    End Sub
    Public Shared Sub Draw2(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char2, position)
    End Sub
    Public Shared Sub Draw3(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char3, position)
    End Sub
    Public Shared Sub Draw4(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char4, position)
    End Sub
    Public Shared Sub Draw5(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char5, position)
    End Sub
    Public Shared Sub Draw6(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char6, position)
    End Sub
    Public Shared Sub Draw7(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char7, position)
    End Sub
    Public Shared Sub Draw8(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char8, position)
    End Sub
    Public Shared Sub Draw9(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.Char9, position)
    End Sub
    Public Shared Sub DrawSemiColon(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.CharSemiColon, position)
    End Sub
    Public Shared Sub DrawDash(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, GH_GeometricFont.CharDash, position)
    End Sub
    ''' <summary>
    ''' Braces use flat caps and bevel joins instead of the round ones used for every other glyph.
    ''' </summary>
    Public Shared Sub DrawBracketOpen(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, LineCap.Flat, LineJoin.Bevel, CharBracketOpen, position)
    End Sub
    Public Shared Sub DrawBracketClose(ByVal graphics As Graphics, ByVal colour As Color, ByVal position As PointF)
      DrawX(graphics, colour, LineCap.Flat, LineJoin.Bevel, CharBracketClose, position)
    End Sub

    ''' <summary>
    ''' Default stroke style: round caps and round joins.
    ''' </summary>
    Private Shared Sub DrawX(ByVal graphics As Graphics, ByVal colour As Color, ByVal path As GraphicsPath, ByVal position As PointF)
      DrawX(graphics, colour, LineCap.Round, LineJoin.Round, path, position)
    End Sub
    ''' <summary>
    ''' Transform moves the path's own points, so the path is altered in place. That is why every
    ''' CharX call must return a new instance, and why disposing it here is safe.
    ''' </summary>
    Private Shared Sub DrawX(ByVal graphics As Graphics, ByVal colour As Color, ByVal cap As LineCap, ByVal join As LineJoin, ByVal path As GraphicsPath, ByVal position As PointF)
      Dim pn As New Pen(colour)
      pn.LineJoin = join
      pn.StartCap = cap
      pn.EndCap = cap

      Dim mt As New Matrix
      mt.Translate(position.X, position.Y)
      path.Transform(mt)
      mt.Dispose() : mt = Nothing

      ' The pen has no width set, so strokes use the Pen default width.
      graphics.DrawPath(pn, path)
      path.Dispose()
      pn.Dispose()
    End Sub
    ''' <summary>
    ''' Renders path.ToString(True) with the glyph font. A null graphics throws; a null path or a
    ''' fully transparent colour draws nothing. position is passed by value, so advancing it here
    ''' does not move the caller's point.
    ''' </summary>
    Public Shared Sub DrawPath(ByVal graphics As Graphics, ByVal path As GH_Path, ByVal colour As Color, ByVal position As PointF)
      If (graphics Is Nothing) Then Throw New ArgumentNullException("graphics")
      If (path Is Nothing) Then Return
      If (colour.A = 0) Then Return

      ' Any character without a case below, besides space, is skipped with a 3 unit advance and no
      ' kerning.
      Dim text As String = path.ToString(True)
      Dim symbols As Char() = text.ToCharArray
      For i As Int32 = 0 To symbols.Length - 1
        Dim cNow As Char = symbols(i)
        Dim cNxt As Char = " "c
        ' The last symbol is paired with a space, and the table has no space entries, so it gets
        ' the default advance of 5.
        If (i < symbols.Length - 1) Then cNxt = symbols(i + 1)

        Select Case cNow
          Case " "c
            ' A space advances only 3 and skips kerning, so the gap after a glyph is that glyph's
            ' kerning plus 3.
            position.X += 3.0F
            Continue For
          Case "{"c : DrawBracketOpen(graphics, colour, position)
          Case "}"c : DrawBracketClose(graphics, colour, position)
          Case "-"c : DrawDash(graphics, colour, position)
          Case ";"c : DrawSemiColon(graphics, colour, position)
          Case "0"c : Draw0(graphics, colour, position)
          Case "1"c : Draw1(graphics, colour, position)
          Case "2"c : Draw2(graphics, colour, position)
          Case "3"c : Draw3(graphics, colour, position)
          Case "4"c : Draw4(graphics, colour, position)
          Case "5"c : Draw5(graphics, colour, position)
          Case "6"c : Draw6(graphics, colour, position)
          Case "7"c : Draw7(graphics, colour, position)
          Case "8"c : Draw8(graphics, colour, position)
          Case "9"c : Draw9(graphics, colour, position)
          Case Else : position.X += 3.0F : Continue For
        End Select

        ' Advance is looked up for the current and next symbol. For example, '4' followed by '3'
        ' moves 6, '1' followed by '0' moves 3, and '2' followed by '5' falls back to the default
        ' 5.
        position.X += KernTable.GetKerning(cNow, cNxt)
      Next
    End Sub

    ''' <summary>
    ''' The integer overloads convert with ToString() and share the string overload below.
    ''' </summary>
    Public Shared Sub DrawNumber(ByVal graphics As Graphics, ByVal number As Int32, ByVal colour As Color, ByVal position As PointF)
      DrawNumber(graphics, number.ToString(), colour, position)
    End Sub
    Public Shared Sub DrawNumber(ByVal graphics As Graphics, ByVal number As UInt32, ByVal colour As Color, ByVal position As PointF)
      DrawNumber(graphics, number.ToString(), colour, position)
    End Sub
    Public Shared Sub DrawNumber(ByVal graphics As Graphics, ByVal number As Int64, ByVal colour As Color, ByVal position As PointF)
      DrawNumber(graphics, number.ToString(), colour, position)
    End Sub
    Public Shared Sub DrawNumber(ByVal graphics As Graphics, ByVal number As UInt64, ByVal colour As Color, ByVal position As PointF)
      DrawNumber(graphics, number.ToString(), colour, position)
    End Sub
    ''' <summary>
    ''' Same loop as DrawPath but only for the dash and digits that an integer's ToString() yields.
    ''' Any other character advances 3 and skips kerning.
    ''' </summary>
    Private Shared Sub DrawNumber(ByVal graphics As Graphics, ByVal number As String, ByVal colour As Color, ByVal position As PointF)
      If (graphics Is Nothing) Then Throw New ArgumentNullException("graphics")
      If (colour.A = 0) Then Return
      Dim symbols As Char() = number.ToCharArray
      For i As Int32 = 0 To symbols.Length - 1
        Dim cNow As Char = symbols(i)
        Dim cNxt As Char = " "c
        If (i < symbols.Length - 1) Then cNxt = symbols(i + 1)

        Select Case cNow
          Case "-"c : DrawDash(graphics, colour, position)
          Case "0"c : Draw0(graphics, colour, position)
          Case "1"c : Draw1(graphics, colour, position)
          Case "2"c : Draw2(graphics, colour, position)
          Case "3"c : Draw3(graphics, colour, position)
          Case "4"c : Draw4(graphics, colour, position)
          Case "5"c : Draw5(graphics, colour, position)
          Case "6"c : Draw6(graphics, colour, position)
          Case "7"c : Draw7(graphics, colour, position)
          Case "8"c : Draw8(graphics, colour, position)
          Case "9"c : Draw9(graphics, colour, position)
          Case Else : position.X += 3.0F : Continue For
        End Select

        position.X += KernTable.GetKerning(cNow, cNxt)
      Next
    End Sub

    ''' <summary>
    ''' Builds the table on the first call and returns the cached instance afterwards. Rows are
    ''' pairs of first symbol, advance and the set of following symbols. Pairs not listed advance 5,
    ''' which is 3 units of glyph width plus 2 of spacing.
    ''' </summary>
    Private Shared Function KernTable() As GH_KernTable
      If (m_table Is Nothing) Then
        m_table = New GH_KernTable(5)
        ' The open brace lets the next glyph sit closer (3) when that glyph's left side is round
        ' or starts at x = 0, and uses 4 for the rest.
        m_table.AddKerning("{"c, 3, "034689-{")
        m_table.AddKerning("{"c, 4, "1257};")

        m_table.AddKerning("}"c, 4, "0123456789-{;")
        m_table.AddKerning("}"c, 3, "}")

        m_table.AddKerning(";"c, 4, "0123456789{};")
        m_table.AddKerning("-"c, 3, "12347")
        m_table.AddKerning("-"c, 4, "05689{};")

        m_table.AddKerning("1"c, 3, "03456789{-")
        m_table.AddKerning("1"c, 4, "12};")

        m_table.AddKerning("2"c, 4, "467")
        m_table.AddKerning("3"c, 4, "7}")
        ' The four is 4 units wide because of its crossbar, so a wider gap of 6 is used before
        ' these symbols.
        m_table.AddKerning("4"c, 6, "3568{-")
        m_table.AddKerning("6"c, 4, "179};")
        m_table.AddKerning("7"c, 4, "46{;")
        m_table.AddKerning("8"c, 4, "};")
        m_table.AddKerning("9"c, 4, "47};")
      End If
      Return m_table
    End Function

    ''' <summary>
    ''' Maps a first character to a list of (next character, advance) entries, with a fixed default
    ''' for any pair not found.
    ''' </summary>
    Private Class GH_KernTable
      Private ReadOnly m_table As SortedDictionary(Of Char, List(Of GH_KernEntry))
      Private ReadOnly m_default As Int32

      Public Sub New(ByVal defaultKerning As Int32)
        m_table = New SortedDictionary(Of Char, List(Of GH_KernEntry))
        m_default = defaultKerning
      End Sub

      ''' <summary>
      ''' Adds one entry per character of cNext, all with the same offset. Repeated calls for the
      ''' same c0 append to its list, and an empty cNext adds nothing useful.
      ''' </summary>
      Public Sub AddKerning(ByVal c0 As Char, ByVal offset As Int32, ByVal cNext As String)
        Dim l As New List(Of GH_KernEntry)(cNext.Length)
        For Each c1 As Char In cNext
          Dim item As GH_KernEntry
          item.Symbol = c1
          item.Offset = offset
          l.Add(item)
        Next

        ' When a pair is added twice, GetKerning returns the first match, so the earlier
        ' AddKerning call wins.
        If (m_table.ContainsKey(c0)) Then
          m_table.Item(c0).AddRange(l)
        Else
          m_table.Add(c0, l)
        End If
      End Sub
      ''' <summary>
      ''' Returns the advance to apply after drawing c0 when c1 follows. The lookup is a linear scan
      ''' of c0's entries; an unknown c0 or c1 gives the default.
      ''' </summary>
      Public Function GetKerning(ByVal c0 As Char, ByVal c1 As Char) As Int32
        Dim pairs As List(Of GH_KernEntry) = Nothing
        If Not m_table.TryGetValue(c0, pairs) Then Return m_default
        If (pairs Is Nothing) Then Return m_default
        For Each item In pairs
          If (item.Symbol = c1) Then Return item.Offset
        Next
        Return m_default
      End Function
    End Class
    ''' <summary>
    ''' One kerning row entry: the following symbol and the advance to use before it.
    ''' </summary>
    Private Structure GH_KernEntry
      Public Symbol As Char
      Public Offset As Int32
    End Structure
  End Class

End Namespace
