' Builds HTML text for help pages by joining lines of markup. EH_HtmlFormatter collects a title, a
' description, optional web and contact links and a list of EH_HtmlRemark entries. HtmlFormat then
' writes a complete document, passing the title, description and remark text through
' ReplaceSpecialCharCodes. EH_HtmlTable owns a list of EH_HtmlTableRow objects and wraps each
' row's FormatHtml output in a TABLE element. Each row keeps its own cell text, cell widths and
' font flags. Palette values become hex colours through HtmlPaletteTag, and every builder joins
' its lines with ASSERT_Util.lf.
Namespace Grasshopper.GUI.HTML

  ''' <summary>
  ''' Holds one remark for EH_HtmlFormatter. AddRemark writes the public fields directly, so the
  ''' defaults here apply only to instances created elsewhere with New.
  ''' </summary>
  Public Class EH_HtmlRemark

    Public m_Text As String = "----"

    Public m_forecolour As EH_HtmlFormatterPalette = EH_HtmlFormatterPalette.Black
    Public m_backcolour As EH_HtmlFormatterPalette = EH_HtmlFormatterPalette.White
  End Class

  Public Class EH_HtmlTableRow
    Protected m_cells As List(Of String)
    Protected m_width As List(Of Integer)
    Protected m_backcolor As Drawing.Color
    Protected m_forecolor As Drawing.Color
    Protected m_header As Boolean = False
    Protected m_italic As Boolean = False
    Protected m_bold As Boolean = False
    ''' <summary>
    ''' Any value of zero or less, including this -1 default, makes SizeStartTag and SizeEndTag
    ''' empty, so no font tag is written.
    ''' </summary>
    Protected m_size As Integer = -1

#Region "properties"

    ''' <summary>
    ''' Fills both lists with n_Cells entries (empty text, width -1), so Content and Width work for
    ''' indices 0 to n_Cells-1. Nothing here adds cells later, so any other index throws. Zero gives
    ''' an empty row, and a negative count makes the List constructor throw.
    ''' </summary>
    Public Sub New(ByVal n_Cells As Integer)
      MyBase.New()

      m_cells = New List(Of String)(n_Cells)
      m_width = New List(Of Integer)(n_Cells)

      For i As Integer = 0 To n_Cells - 1
        m_cells.Add(String.Empty)
        m_width.Add(-1)
      Next
    End Sub

    Public Property BackColor() As Drawing.Color
      Get
        Return m_backcolor
      End Get
      Set(ByVal value As Drawing.Color)
        m_backcolor = value
      End Set
    End Property

    Public Property ForeColor() As Drawing.Color
      Get
        Return m_forecolor
      End Get
      Set(ByVal value As Drawing.Color)
        m_forecolor = value
      End Set
    End Property

    Public Property Header() As Boolean
      Get
        Return m_header
      End Get
      Set(ByVal value As Boolean)
        m_header = value
      End Set
    End Property

    Public Property Italic() As Boolean
      Get
        Return m_italic
      End Get
      Set(ByVal value As Boolean)
        m_italic = value
      End Set
    End Property

    Public Property Bold() As Boolean
      Get
        Return m_bold
      End Get
      Set(ByVal value As Boolean)
        m_bold = value
      End Set
    End Property

    Public Property Size() As Integer
      Get
        Return m_size
      End Get
      Set(ByVal value As Integer)
        m_size = value
      End Set
    End Property

    ''' <summary>
    ''' Each tag property returns an empty string when its flag is off. FormatHtml can then
    ''' concatenate all six tags unconditionally.
    ''' </summary>
    Private ReadOnly Property ItalicStartTag() As String
      Get
        If m_italic = False Then Return String.Empty
        Return "<i>"
      End Get
    End Property

    Private ReadOnly Property ItalicEndTag() As String
      Get
        If m_italic = False Then Return String.Empty
        Return "</i>"
      End Get
    End Property

    Private ReadOnly Property BoldStartTag() As String
      Get
        If m_bold = False Then Return String.Empty
        Return "<b>"
      End Get
    End Property

    Private ReadOnly Property BoldEndTag() As String
      Get
        If m_bold = False Then Return String.Empty
        Return "</b>"
      End Get
    End Property

    Private ReadOnly Property SizeStartTag() As String
      Get
        If m_size <= 0 Then Return String.Empty
        Return String.Format("<font size={0}>", Me.Size)
      End Get
    End Property

    Private ReadOnly Property SizeEndTag() As String
      Get
        If m_size <= 0 Then Return String.Empty
        Return "</font>"
      End Get
    End Property

#End Region

    Default Public Property Content(ByVal cell_index As Integer) As String
      Get
        Return m_cells(cell_index)
      End Get
      Set(ByVal value As String)
        m_cells(cell_index) = value
      End Set
    End Property

    ''' <summary>
    ''' Width is a percentage of the table width. A value of zero or less means the cell gets an
    ''' equal automatic share.
    ''' </summary>
    Public Property Width(ByVal index As Integer) As Integer
      Get
        Return m_width(index)
      End Get
      Set(ByVal value As Integer)
        m_width(index) = value
      End Set
    End Property

    ''' <summary>
    ''' Emits one TR with one TD per cell. Cell text is inserted as-is, so any markup in it reaches
    ''' the output unchanged.
    ''' </summary>
    Public Function FormatHtml() As String
      Dim sLines As New List(Of String)
      sLines.Add("<TR VALIGN=TOP>")
      For i As Integer = 0 To m_cells.Count - 1
        'Process width%
        Dim widthstring As String = String.Empty
        If m_width(i) > 0 Then
          widthstring = String.Format("WIDTH={0:0}%", m_width(i))
        Else
          ' Automatic widths use floating division rounded by the "0" format. With 3 cells, 100/3
          ' = 33.33 gives "WIDTH=33%"; with 6 cells, 16.67 gives "WIDTH=17%". Explicit widths in
          ' other cells are not subtracted from this share.
          widthstring = String.Format("WIDTH={0:0}%", 100 / m_cells.Count)
        End If

        ' Header rows differ only in the grey #dddddd cell background; the text formatting is the
        ' same as in plain rows.
        If Header Then
          sLines.Add(String.Format("  <TD {0} BGCOLOR=""#dddddd"">", widthstring))
          ' Tags open in the order size, bold, italic and close in reverse, so they nest
          ' correctly. The cell text is padded with one space on each side.
          sLines.Add(String.Format("    <P>{0}{1}{2} {3} {4}{5}{6}</P>", SizeStartTag, BoldStartTag, ItalicStartTag, m_cells(i), ItalicEndTag, BoldEndTag, SizeEndTag))
        Else
          sLines.Add(String.Format("  <TD {0}>", widthstring))
          sLines.Add(String.Format("    <P>{0}{1}{2} {3} {4}{5}{6}</P>", SizeStartTag, BoldStartTag, ItalicStartTag, m_cells(i), ItalicEndTag, BoldEndTag, SizeEndTag))
        End If
        sLines.Add("  </TD>")
      Next
      sLines.Add("</TR>")
      Return String.Join(ASSERT_Util.lf, sLines.ToArray())
    End Function
  End Class

  Public Class EH_HtmlTable

#Region "class members"
    Protected m_rows As List(Of EH_HtmlTableRow)
    Protected m_border As Integer
    Protected m_padding As Integer
    Protected m_width As Integer
#End Region


    Public Sub New()
      MyBase.New()
      m_rows = New List(Of EH_HtmlTableRow)
      m_border = 1
      m_padding = 2
      m_width = 100
    End Sub

    ''' <summary>
    ''' Creates rows rows, each with columns cells. When rows is zero or negative, the loop does not
    ''' run and the guard skips the header flag. Only row 0 can be marked as a header here.
    ''' </summary>
    Public Sub New(ByVal rows As Integer, ByVal columns As Integer, ByVal FirstRowIsHeader As Boolean)
      MyBase.New()
      m_rows = New List(Of EH_HtmlTableRow)
      m_border = 1
      m_padding = 2
      m_width = 100

      For i As Integer = 1 To rows
        m_rows.Add(New EH_HtmlTableRow(columns))
      Next
      If rows > 0 Then m_rows(0).Header = FirstRowIsHeader
    End Sub

    Default Public Property Row(ByVal index As Integer) As EH_HtmlTableRow
      Get
        Return m_rows(index)
      End Get
      Set(ByVal value As EH_HtmlTableRow)
        m_rows(index) = value
      End Set
    End Property

    ''' <summary>
    ''' Passes the call to the row and then to its cell; an index out of range at either level
    ''' throws.
    ''' </summary>
    Public Property Content(ByVal row As Integer, ByVal column As Integer) As String
      Get
        Return m_rows(row).Content(column)
      End Get
      Set(ByVal value As String)
        m_rows(row).Content(column) = value
      End Set
    End Property

    Public Property ColumnWidth(ByVal index As Integer) As Integer
      Get
        ' Reads from row 0 only, so it throws on a table with no rows. The setter writes to every
        ' row, which keeps row 0 representative unless a row's Width is changed directly through
        ' Row(index).
        Return m_rows(0).Width(index)
      End Get
      Set(ByVal value As Integer)
        'Ensure the widths of each cell in a column is consistent across all rows
        For Each row As EH_HtmlTableRow In m_rows
          row.Width(index) = value
        Next
      End Set
    End Property

    ''' <summary>
    ''' Applies the same font size to every existing row; zero or less removes the font tags. Rows
    ''' added afterwards keep their own size.
    ''' </summary>
    Public Sub SetAllTextSizes(ByVal nSize As Integer)
      For Each row As EH_HtmlTableRow In m_rows
        row.Size = nSize
      Next
    End Sub

    Public Property Border() As Integer
      Get
        Return m_border
      End Get
      Set(ByVal value As Integer)
        m_border = value
      End Set
    End Property

    Public Property Padding() As Integer
      Get
        Return m_padding
      End Get
      Set(ByVal value As Integer)
        m_padding = value
      End Set
    End Property

    Public Property Width() As Integer
      Get
        Return m_width
      End Get
      Set(ByVal value As Integer)
        ' Clamps the value to the range 1 to 100, so 150 becomes 100 and 0 becomes 1. Border and
        ' Padding are stored unclamped.
        m_width = Math.Min(Math.Max(value, 1), 100)
      End Set
    End Property

    Public Function FormatHtml() As String
      Dim sLines As New List(Of String)

      sLines.Add(String.Format("<TABLE WIDTH={0}% BORDER={1} BORDERCOLOR=""#dddddd"" CELLPADDING={2} CELLSPACING=0>", Me.Width, Me.Border, Me.Padding))

      For Each row As EH_HtmlTableRow In m_rows
        sLines.Add(row.FormatHtml)
      Next

      sLines.Add("</TABLE>")

      Return String.Join(ASSERT_Util.lf, sLines.ToArray())
    End Function

  End Class

  ''' <summary>
  ''' m_Source is read only as the fallback name in the contact link, when Title is Nothing.
  ''' </summary>
  Public Class EH_HtmlFormatter

#Region "class members"
    Protected m_Source As Kernel.IEH_InstanceDescription
    Protected m_Title As String
    Protected m_Description As String
    Protected m_Remarks As New List(Of EH_HtmlRemark)

    Protected m_link_webpage As String
    Protected m_link_contact As String
#End Region

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal nSource As Kernel.IEH_InstanceDescription)
      Me.New()
      m_Source = nSource
    End Sub

    ''' <summary>
    ''' Each overload calls the next shorter one and then sets one more field.
    ''' </summary>
    Public Sub New(ByVal nSource As Kernel.IEH_InstanceDescription, ByVal nTitle As String)
      Me.New(nSource)
      m_Title = nTitle
    End Sub

    Public Sub New(ByVal nSource As Kernel.IEH_InstanceDescription, ByVal nTitle As String, ByVal nDescription As String)
      Me.New(nSource, nTitle)
      m_Description = nDescription
    End Sub

    Public Property Title() As String
      Get
        Return m_Title
      End Get
      Set(ByVal value As String)
        m_Title = value
      End Set
    End Property

    Public Property Description() As String
      Get
        Return m_Description
      End Get
      Set(ByVal value As String)
        m_Description = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so remarks that callers add or remove directly also change the output
    ''' of HtmlFormat.
    ''' </summary>
    Public ReadOnly Property Remarks() As List(Of EH_HtmlRemark)
      Get
        Return m_Remarks
      End Get
    End Property

    Public Property WebPageURI() As String
      Get
        Return m_link_webpage
      End Get
      Set(ByVal value As String)
        m_link_webpage = value
      End Set
    End Property

    Public Property ContactURI() As String
      Get
        Return m_link_contact
      End Get
      Set(ByVal value As String)
        m_link_contact = value
      End Set
    End Property

    Public Sub AddRemark(ByVal text As String, Optional ByVal forecolour As EH_HtmlFormatterPalette = EH_HtmlFormatterPalette.Black, _
                                               Optional ByVal backcolour As EH_HtmlFormatterPalette = EH_HtmlFormatterPalette.White)
      Dim nRemark As New EH_HtmlRemark
      nRemark.m_Text = text
      nRemark.m_forecolour = forecolour
      nRemark.m_backcolour = backcolour
      m_Remarks.Add(nRemark)
    End Sub

    ''' <summary>
    ''' Replaces a fixed set of symbols with numeric character references. It does not escape &lt;,
    ''' &gt; or &amp;, so markup in the text passes through. The source must not be Nothing, because
    ''' Replace is called on it.
    ''' </summary>
    Public Shared Function ReplaceSpecialCharCodes(ByVal source As String) As String
      Dim result As String = source
      result = result.Replace("©", "&#169;")
      result = result.Replace("®", "&#174;")
      result = result.Replace("²", "&#178;")
      result = result.Replace("³", "&#179;")
      result = result.Replace("×", "&#215;")
      result = result.Replace("™", "&#8482;")
      Return result
    End Function

    ''' <summary>
    ''' Every "~" becomes a non-breaking space, so a literal tilde cannot survive this call.
    ''' HtmlFormat does not call this method; callers must apply it themselves.
    ''' </summary>
    Public Shared Function ReplaceBoxDrawingCodes(ByVal source As String) As String
      Dim result As String = source
      result = result.Replace("~", "&nbsp;")
      result = result.Replace("●", "&#9679;")
      result = result.Replace("○", "&#9675;")
      result = result.Replace("│", "&#9474;")
      result = result.Replace("─", "&#9472;")
      result = result.Replace("┌", "&#9484;")
      result = result.Replace("└", "&#9492;")
      result = result.Replace("┐", "&#9488;")
      result = result.Replace("┘", "&#9496;")
      result = result.Replace("┬", "&#9516;")
      result = result.Replace("┤", "&#9508;")
      result = result.Replace("┴", "&#9524;")
      result = result.Replace("├", "&#9500;")
      result = result.Replace("┼", "&#9532;")
      result = result.Replace("║", "&#9553;")
      result = result.Replace("═", "&#9552;")
      result = result.Replace("╔", "&#9556;")
      result = result.Replace("╚", "&#9562;")
      result = result.Replace("╗", "&#9559;")
      result = result.Replace("╝", "&#9565;")
      result = result.Replace("╦", "&#9574;")
      result = result.Replace("╣", "&#9571;")
      result = result.Replace("╩", "&#9577;")
      result = result.Replace("╠", "&#9568;")
      result = result.Replace("╬", "&#9580;")
      result = result.Replace("╓", "&#9555;")
      result = result.Replace("╖", "&#9558;")
      result = result.Replace("╜", "&#9564;")
      result = result.Replace("╙", "&#9561;")
      result = result.Replace("╟", "&#9567;")
      result = result.Replace("╥", "&#9573;")
      result = result.Replace("╢", "&#9570;")
      result = result.Replace("╨", "&#9576;")
      result = result.Replace("╫", "&#9579;")
      result = result.Replace("╒", "&#9554;")
      result = result.Replace("╕", "&#9557;")
      result = result.Replace("╛", "&#9563;")
      result = result.Replace("╘", "&#9560;")
      result = result.Replace("╞", "&#9566;")
      result = result.Replace("╤", "&#9572;")
      result = result.Replace("╡", "&#9569;")
      result = result.Replace("╧", "&#9575;")
      result = result.Replace("╪", "&#9578;")
      Return result
    End Function

    ''' <summary>
    ''' Writes the sections in a fixed order: head, title, description, links, remarks. A section
    ''' whose field is Nothing is skipped, but an empty string still produces its markup.
    ''' </summary>
    Public Function HtmlFormat() As String

      Dim sLines As New List(Of String)
      sLines.Add("<!-- <!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN""> -->")
      sLines.Add("<HTML>")

      'Header
      sLines.Add("<HEAD>")
      ' The declared charset is windows-1252, which is why non-ASCII symbols in the body text are
      ' turned into numeric references.
      sLines.Add("  <META HTTP-EQUIV=""CONTENT-TYPE"" CONTENT=""text/html; charset=windows-1252"">")
      ' The TITLE element uses the raw title without ReplaceSpecialCharCodes. A Nothing title
      ' formats as an empty string here.
      sLines.Add(String.Format("  <TITLE>{0}</TITLE>", Title))
      sLines.Add(String.Format("  <META NAME=""GENERATOR"" CONTENT=""Grasshopper ({0})"">", Grasshopper.Plugin.EH_GrasshopperPlugin.CurrentVersion.ToString))
      sLines.Add("</HEAD>")
      sLines.Add("")

      'Body
      sLines.Add("")
      sLines.Add("<BODY LANG=""en-US"" DIR=""LTR"">")

      'Body.Title
      If (m_Title IsNot Nothing) Then
        sLines.Add("<P><FONT COLOR=""#000080""><H3>")
        sLines.Add(ReplaceSpecialCharCodes(m_Title))
        sLines.Add("</H3></FONT><HR></P>")
        sLines.Add("")
      End If

      'Body.Description
      If (m_Description IsNot Nothing) Then
        sLines.Add("<P><FONT COLOR=""#000000""><FONT SIZE=3 STYLE=""font-size: 12pt"">")
        sLines.Add(ReplaceSpecialCharCodes(m_Description))
        sLines.Add("</FONT></FONT></P><BR>")
        sLines.Add("")
      End If

      'Links
      sLines.Add("<P>")
      If (m_link_webpage IsNot Nothing) Then
        ' The link value is inserted into HREF without escaping.
        sLines.Add(String.Format("<FONT SIZE=3 STYLE=""font-size: 10pt""><I><A HREF=""{0}"" TARGET=""_blank"">", m_link_webpage))
        sLines.Add("Further information")
        sLines.Add("</A></I></FONT></FONT><BR>")
      End If
      If (m_link_contact IsNot Nothing) Then
        ' Uses Title for the mail subject and falls back to m_Source.Name. That fallback needs a
        ' source whenever Title is Nothing.
        Dim name As String = Title
        If (name Is Nothing) Then name = m_Source.Name

        sLines.Add(String.Format("<FONT SIZE=3 STYLE=""font-size: 10pt""><I><A HREF=""mailto:{0}?subject=Regarding: {1} (Grasshopper)"" TARGET=""_blank"">", m_link_contact, name))
        sLines.Add("Developer contact")
        sLines.Add("</A></I></FONT></FONT>")
      End If
      ' The paragraph around the links is written even when neither link is set.
      sLines.Add("</P><BR>")
      sLines.Add("")

      'Remarks/Warnings
      If (m_Remarks.Count > 0) Then
        sLines.Add("<HR>")
        sLines.Add("<FONT COLOR=""#000000""><FONT SIZE=3 STYLE=""font-size: 10pt"">")
        sLines.Add("Remarks:")
        sLines.Add("</FONT></FONT>")
        sLines.Add("")
        sLines.Add("<UL>")
        For Each remark As EH_HtmlRemark In m_Remarks
          ' Maps each remark's palette values to hex colours, background first and text colour
          ' second.
          sLines.Add(String.Format("<LI><P STYLE=""background: {0}""><FONT COLOR=""{1}""><FONT SIZE=3 STYLE=""font-size: 10pt"">", HtmlPaletteTag(remark.m_backcolour), HtmlPaletteTag(remark.m_forecolour)))
          sLines.Add(ReplaceSpecialCharCodes(remark.m_Text))
          sLines.Add("<BR></FONT></FONT></P>")
        Next
        sLines.Add("</UL>")
        sLines.Add("")
      End If

      'Body.conclusion
      sLines.Add("</BODY>")
      sLines.Add("</HTML>")

      Return String.Join(ASSERT_Util.lf, sLines.ToArray)
    End Function

    ''' <summary>
    ''' Unknown palette values are reported through ASSERT_Util.ASSERT with a fixed Guid and fall
    ''' back to black.
    ''' </summary>
    Public Shared Function HtmlPaletteTag(ByVal palette As EH_HtmlFormatterPalette) As String

      Select Case palette
        Case EH_HtmlFormatterPalette.Black
          Return "#000000"
        Case EH_HtmlFormatterPalette.White
          Return "#ffffff"
        Case EH_HtmlFormatterPalette.Gray
          Return "#bfbfbf"
        Case EH_HtmlFormatterPalette.Red
          Return "#cc0000"
        Case EH_HtmlFormatterPalette.Green
          Return "#30ba00"
        Case EH_HtmlFormatterPalette.Blue
          Return "#0400ab"
        Case EH_HtmlFormatterPalette.Cyan
          Return "#00ca72"
        Case EH_HtmlFormatterPalette.Magenta
          Return "#ea0062"
        Case EH_HtmlFormatterPalette.Yellow
          Return "#ff8300"
        Case Else
          ASSERT_Util.ASSERT(New Guid("{7C86CC5E-2F9F-4b54-91E9-539AE401F6CD}"), "Unknown EH_HtmlFormatterPalette tag")
          Return "#000000"
      End Select

    End Function

  End Class

End Namespace
