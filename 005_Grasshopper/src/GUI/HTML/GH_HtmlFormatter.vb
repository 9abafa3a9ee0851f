' Builds simple HTML 4 help pages as strings. GH_HtmlTableRow and GH_HtmlTable produce table
' markup with percentage column widths and optional bold, italic and font-size wrapping.
' GH_HtmlFormatter assembles a whole page with a title, a description, web links and a list of
' coloured remarks, escaping a fixed set of symbols to numeric character references. Each class
' holds its content in fields and lists and builds markup only when its format method is called,
' joining the lines with Environment.NewLine.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.HTML

#Region ""
  ''' <summary>
  ''' Plain data holder for one remark. The defaults give the text "----" in black on white until
  ''' AddRemark overwrites them.
  ''' </summary>
  Public Class GH_HtmlRemark
    Public m_Text As String = "----"
    Public m_forecolour As GH_HtmlFormatterPalette = GH_HtmlFormatterPalette.Black
    Public m_backcolour As GH_HtmlFormatterPalette = GH_HtmlFormatterPalette.White
  End Class
  Public Class GH_HtmlTableRow
    ''' <summary>
    ''' m_cells and m_width are parallel lists whose length is fixed at construction, because the
    ''' index setters only replace existing entries.
    ''' </summary>
    Protected m_cells As List(Of String)
    Protected m_width As List(Of Integer)
    Protected m_backcolor As Drawing.Color
    Protected m_forecolor As Drawing.Color

    Protected m_header As Boolean = False
    Protected m_italic As Boolean = False
    Protected m_bold As Boolean = False
    ''' <summary>
    ''' Any value of 0 or below, including the default -1, means no font tag is written.
    ''' </summary>
    Protected m_size As Integer = -1

    ''' <summary>
    ''' Every cell starts empty with width -1, and FormatHtml turns that width into an even share of
    ''' the row.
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
      Set(ByVal Value As Drawing.Color)
        m_backcolor = Value
      End Set
    End Property
    Public Property ForeColor() As Drawing.Color
      Get
        Return m_forecolor
      End Get
      Set(ByVal Value As Drawing.Color)
        m_forecolor = Value
      End Set
    End Property

    Public Property Header() As Boolean
      Get
        Return m_header
      End Get
      Set(ByVal Value As Boolean)
        m_header = Value
      End Set
    End Property
    Public Property Italic() As Boolean
      Get
        Return m_italic
      End Get
      Set(ByVal Value As Boolean)
        m_italic = Value
      End Set
    End Property
    Public Property Bold() As Boolean
      Get
        Return m_bold
      End Get
      Set(ByVal Value As Boolean)
        m_bold = Value
      End Set
    End Property
    Public Property Size() As Integer
      Get
        Return m_size
      End Get
      Set(ByVal Value As Integer)
        m_size = Value
      End Set
    End Property

    Private ReadOnly Property ItalicStartTag() As String
      Get
        If Not m_italic Then Return String.Empty
        Return "<i>"
      End Get
    End Property
    Private ReadOnly Property ItalicEndTag() As String
      Get
        If Not m_italic Then Return String.Empty
        Return "</i>"
      End Get
    End Property
    Private ReadOnly Property BoldStartTag() As String
      Get
        If Not m_bold Then Return String.Empty
        Return "<b>"
      End Get
    End Property
    Private ReadOnly Property BoldEndTag() As String
      Get
        If Not m_bold Then Return String.Empty
        Return "</b>"
      End Get
    End Property
    ''' <summary>
    ''' The size goes straight into the legacy font tag, so a Size of 2 gives "&lt;font size=2&gt;".
    ''' </summary>
    Private ReadOnly Property SizeStartTag() As String
      Get
        If (m_size <= 0) Then Return String.Empty
        Return String.Format("<font size={0}>", Size)
      End Get
    End Property
    Private ReadOnly Property SizeEndTag() As String
      Get
        If (m_size <= 0) Then Return String.Empty
        Return "</font>"
      End Get
    End Property

    ''' <summary>
    ''' Indexes outside 0 to n_Cells-1 throw, because the list is never grown.
    ''' </summary>
    Default Public Property Content(ByVal cell_index As Integer) As String
      Get
        Return m_cells(cell_index)
      End Get
      Set(ByVal Value As String)
        m_cells(cell_index) = Value
      End Set
    End Property

    Public Property Width(ByVal index As Integer) As Integer
      Get
        Return m_width(index)
      End Get
      Set(ByVal Value As Integer)
        m_width(index) = Value
      End Set
    End Property

    Public Function FormatHtml() As String
      Dim lines As New List(Of String)

      lines.Add("<TR VALIGN=TOP>")
      For i As Integer = 0 To m_cells.Count - 1
        Dim strWidth As String = String.Empty
        ' A positive width is used as a percentage. Otherwise each cell gets 100 divided by the
        ' cell count, rounded by the "0" format, so 3 cells give 33.33 written as "33%" and 6
        ' cells give 16.67 written as "17%".
        If (m_width(i) > 0) Then
          strWidth = String.Format("WIDTH={0:0}%", m_width(i))
        Else
          strWidth = String.Format("WIDTH={0:0}%", 100.0 / m_cells.Count)
        End If

        ' Header cells differ only in their grey background and share the same text formatting.
        ' The tags open as size, bold, italic and close in reverse order, with one space on each
        ' side of the cell text.
        If (Header) Then
          lines.Add(String.Format("  <TD {0} BGCOLOR=""#dddddd"">", strWidth))
          lines.Add(String.Format("    <P>{0}{1}{2} {3} {4}{5}{6}</P>", SizeStartTag, BoldStartTag, ItalicStartTag, m_cells(i), ItalicEndTag, BoldEndTag, SizeEndTag))
        Else
          lines.Add(String.Format("  <TD {0}>", strWidth))
          lines.Add(String.Format("    <P>{0}{1}{2} {3} {4}{5}{6}</P>", SizeStartTag, BoldStartTag, ItalicStartTag, m_cells(i), ItalicEndTag, BoldEndTag, SizeEndTag))
        End If

        lines.Add("  </TD>")
      Next
      lines.Add("</TR>")

      Return String.Join(Environment.NewLine, lines.ToArray)
    End Function
  End Class
  Public Class GH_HtmlTable
    Protected m_rows As List(Of GH_HtmlTableRow)
    Protected m_border As Integer = 1
    Protected m_padding As Integer = 2
    Protected m_width As Integer = 100

    Public Sub New()
      MyBase.New()

      m_rows = New List(Of GH_HtmlTableRow)
    End Sub
    ''' <summary>
    ''' The loop runs from 1 to rows, so a zero or negative count gives an empty table. Only the
    ''' first row can be marked as a header here.
    ''' </summary>
    Public Sub New(ByVal rows As Integer, ByVal columns As Integer, ByVal FirstRowIsHeader As Boolean)
      MyBase.New()

      m_rows = New List(Of GH_HtmlTableRow)
      For y As Integer = 1 To rows
        m_rows.Add(New GH_HtmlTableRow(columns))
      Next

      If (rows > 0) Then m_rows(0).Header = FirstRowIsHeader
    End Sub

    Default Public Property Row(ByVal index As Integer) As GH_HtmlTableRow
      Get
        Return m_rows(index)
      End Get
      Set(ByVal Value As GH_HtmlTableRow)
        m_rows(index) = Value
      End Set
    End Property

    ''' <summary>
    ''' Forwards to the row's default indexer, so both the row index and the column index must
    ''' already exist.
    ''' </summary>
    Public Property Content(ByVal row As Integer, ByVal column As Integer) As String
      Get
        Return m_rows(row)(column)
      End Get
      Set(ByVal Value As String)
        m_rows(row)(column) = Value
      End Set
    End Property
    ''' <summary>
    ''' The getter reads the first row's width and throws when the table has no rows. The setter
    ''' writes the same value to every row so all rows agree.
    ''' </summary>
    Public Property ColumnWidth(ByVal index As Integer) As Integer
      Get
        Return m_rows(0).Width(index)
      End Get
      Set(ByVal Value As Integer)
        For Each r As GH_HtmlTableRow In m_rows
          r.Width(index) = Value
        Next
      End Set
    End Property
    ''' <summary>
    ''' Applies one font size to every row; any value of 0 or below removes the font tag from all of
    ''' them.
    ''' </summary>
    Public Sub SetAllTextSizes(ByVal nSize As Integer)
      For Each r As GH_HtmlTableRow In m_rows
        r.Size = nSize
      Next
    End Sub

    Public Property Border() As Integer
      Get
        Return m_border
      End Get
      Set(ByVal Value As Integer)
        m_border = Value
      End Set
    End Property
    Public Property Padding() As Integer
      Get
        Return m_padding
      End Get
      Set(ByVal Value As Integer)
        m_padding = Value
      End Set
    End Property
    Public Property Width() As Integer
      Get
        Return m_width
      End Get
      Set(ByVal Value As Integer)
        ' Clamped to the range 1 to 100 because it is written as a percentage, so 0 becomes 1 and
        ' 150 becomes 100.
        m_width = Math.Min(Math.Max(Value, 1), 100)
      End Set
    End Property

    Public Function FormatHtml() As String
      Dim lines As New List(Of String)

      lines.Add(String.Format("<TABLE WIDTH={0}% BORDER={1} BORDERCOLOR=""#dddddd"" CELLPADDING={2} CELLSPACING=0>", Width, Border, Padding))
      For Each r As GH_HtmlTableRow In m_rows
        lines.Add(r.FormatHtml)
      Next
      lines.Add("</TABLE>")

      Return String.Join(Environment.NewLine, lines.ToArray)
    End Function
  End Class
  Public Class GH_HtmlFormatter
#Region "Fields"
    ''' <summary>
    ''' Read only when a contact link is set and Title is Nothing, to supply a fallback name.
    ''' </summary>
    Protected m_source As IGH_InstanceDescription
    Protected m_title As String
    Protected m_description As String

    ''' <summary>
    ''' Exposed directly through Remarks, so callers can also add or remove entries without going
    ''' through AddRemark.
    ''' </summary>
    Protected m_remarks As New List(Of GH_HtmlRemark)

    Protected m_link_webpage As String 'Informative web page on the subject
    Protected m_link_contact As String 'WebPage to notify the developer of found errors (email link)
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Each constructor chains to the shorter one, so any field not passed stays Nothing and its
    ''' page section is left out.
    ''' </summary>
    Public Sub New(ByVal nSource As IGH_InstanceDescription)
      Me.New()
      Me.m_source = nSource
    End Sub
    Public Sub New(ByVal nSource As IGH_InstanceDescription, ByVal nTitle As String)
      Me.New(nSource)
      Me.m_title = nTitle
    End Sub
    Public Sub New(ByVal nSource As IGH_InstanceDescription, ByVal nTitle As String, ByVal nDescription As String)
      Me.New(nSource, nTitle)
      Me.m_description = nDescription
    End Sub
#End Region

#Region "Properties"
    Public Property Title() As String
      Get
        Return m_title
      End Get
      Set(ByVal Value As String)
        m_title = Value
      End Set
    End Property
    Public Property Description() As String
      Get
        Return m_description
      End Get
      Set(ByVal Value As String)
        m_description = Value
      End Set
    End Property
    Public ReadOnly Property Remarks() As List(Of GH_HtmlRemark)
      Get
        Return m_remarks
      End Get
    End Property

    Public Property WebPageURI() As String
      Get
        Return m_link_webpage
      End Get
      Set(ByVal Value As String)
        m_link_webpage = Value
      End Set
    End Property
    Public Property ContactURI() As String
      Get
        Return m_link_contact
      End Get
      Set(ByVal Value As String)
        m_link_contact = Value
      End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Colours default to black text on a white background and are converted to hex only when the
    ''' page is rendered.
    ''' </summary>
    Public Sub AddRemark(ByVal text As String, Optional ByVal forecolour As GH_HtmlFormatterPalette = GH_HtmlFormatterPalette.Black, Optional ByVal backcolour As GH_HtmlFormatterPalette = GH_HtmlFormatterPalette.White)
      Dim r As New GH_HtmlRemark
      r.m_Text = text
      r.m_forecolour = forecolour
      r.m_backcolour = backcolour
      m_remarks.Add(r)
    End Sub

    ''' <summary>
    ''' Replaces each listed symbol with its numeric character reference and leaves all other text,
    ''' including markup characters, as it is.
    ''' </summary>
    Public Shared Function ReplaceSpecialCharCodes(ByVal source As String) As String
      Dim rc As String = source
      rc = rc.Replace("©", "&#169;")
      rc = rc.Replace("®", "&#174;")
      rc = rc.Replace("²", "&#178;")
      rc = rc.Replace("³", "&#179;")
      rc = rc.Replace("×", "&#215;")
      rc = rc.Replace("™", "&#8482;")
      Return rc
    End Function
    ''' <summary>
    ''' Turns each "~" into a non-breaking space and each single-line, double-line and mixed
    ''' box-drawing character into its numeric reference, so text diagrams keep their spacing and
    ''' lines in HTML.
    ''' </summary>
    Public Shared Function ReplaceBoxDrawingCodes(ByVal source As String) As String
      Dim rc As String = source
      rc = rc.Replace("~", "&nbsp;")
      rc = rc.Replace("●", "&#9679;")
      rc = rc.Replace("○", "&#9675;")
      rc = rc.Replace("│", "&#9474;")
      rc = rc.Replace("─", "&#9472;")
      rc = rc.Replace("┌", "&#9484;")
      rc = rc.Replace("└", "&#9492;")
      rc = rc.Replace("┐", "&#9488;")
      rc = rc.Replace("┘", "&#9496;")
      rc = rc.Replace("┬", "&#9516;")
      rc = rc.Replace("┤", "&#9508;")
      rc = rc.Replace("┴", "&#9524;")
      rc = rc.Replace("├", "&#9500;")
      rc = rc.Replace("┼", "&#9532;")

      rc = rc.Replace("║", "&#9553;")
      rc = rc.Replace("═", "&#9552;")
      rc = rc.Replace("╔", "&#9556;")
      rc = rc.Replace("╚", "&#9562;")
      rc = rc.Replace("╗", "&#9559;")
      rc = rc.Replace("╝", "&#9565;")
      rc = rc.Replace("╦", "&#9574;")
      rc = rc.Replace("╣", "&#9571;")
      rc = rc.Replace("╩", "&#9577;")
      rc = rc.Replace("╠", "&#9568;")
      rc = rc.Replace("╬", "&#9580;")

      rc = rc.Replace("╓", "&#9555;")
      rc = rc.Replace("╖", "&#9558;")
      rc = rc.Replace("╜", "&#9564;")
      rc = rc.Replace("╙", "&#9561;")
      rc = rc.Replace("╟", "&#9567;")
      rc = rc.Replace("╥", "&#9573;")
      rc = rc.Replace("╢", "&#9570;")
      rc = rc.Replace("╨", "&#9576;")
      rc = rc.Replace("╫", "&#9579;")

      rc = rc.Replace("╒", "&#9554;")
      rc = rc.Replace("╕", "&#9557;")
      rc = rc.Replace("╛", "&#9563;")
      rc = rc.Replace("╘", "&#9560;")
      rc = rc.Replace("╞", "&#9566;")
      rc = rc.Replace("╤", "&#9572;")
      rc = rc.Replace("╡", "&#9569;")
      rc = rc.Replace("╧", "&#9575;")
      rc = rc.Replace("╪", "&#9578;")
      Return rc
    End Function

    ''' <summary>
    ''' Sections are written in a fixed order: head, title, description, links, remarks. Each
    ''' optional section appears only when its field is not Nothing, or for remarks when the list is
    ''' not empty.
    ''' </summary>
    Public Function HtmlFormat() As String
      Dim lines As New List(Of String)

      lines.Add("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
      lines.Add("<HTML>")
      lines.Add("<HEAD>")
      lines.Add("  <META HTTP-EQUIV=""CONTENT-TYPE"" CONTENT=""text/html; charset=windows-1252"">")
      ' The head title uses the raw Title, so Nothing gives an empty element. The body heading
      ' below is escaped through ReplaceSpecialCharCodes.
      lines.Add(String.Format("  <TITLE>{0}</TITLE>", Title))
      lines.Add(String.Format("  <META NAME=""GENERATOR"" CONTENT=""Grasshopper ({0})"">", Versioning.VersionString))
      lines.Add("</HEAD>")
      lines.Add("")
      lines.Add("")
      lines.Add("<BODY LANG=""en-US"" DIR=""LTR"">")

      If (m_title IsNot Nothing) Then
        lines.Add("<P><FONT COLOR=""#000080""><H3>")
        lines.Add(ReplaceSpecialCharCodes(m_title))
        lines.Add("</H3></FONT><HR></P>")
        lines.Add("")
      End If
      If (m_description IsNot Nothing) Then
        lines.Add("<P><FONT COLOR=""#000000""><FONT SIZE=3 STYLE=""font-size: 12pt"">")
        lines.Add(ReplaceSpecialCharCodes(m_description))
        lines.Add("</FONT></FONT></P><BR>")
        lines.Add("")
      End If

      lines.Add("<P>")
      ' Both link values are inserted into HREF exactly as given and open in a new window.
      If (m_link_webpage IsNot Nothing) Then
        lines.Add(String.Format("<FONT SIZE=3 STYLE=""font-size: 10pt""><I><A HREF=""{0}"" TARGET=""_blank"">", m_link_webpage))
        lines.Add("Further information")
        lines.Add("</A></I></FONT></FONT><BR>")
      End If
      If (m_link_contact IsNot Nothing) Then
        Dim strTitle As String = Title
        ' Falls back to the source's Name when no title is set, so m_source must not be Nothing
        ' whenever a contact link is set without a title.
        If (strTitle Is Nothing) Then strTitle = m_source.Name

        lines.Add(String.Format("<FONT SIZE=3 STYLE=""font-size: 10pt""><I><A HREF=""{0}"" TARGET=""_blank"">", m_link_contact, strTitle))
        lines.Add("Developer contact")
        lines.Add("</A></I></FONT></FONT>")
      End If
      lines.Add("</P><BR>")
      lines.Add("")


      If (m_remarks.Count > 0) Then
        lines.Add("<HR>")
        lines.Add("<FONT COLOR=""#000000""><FONT SIZE=3 STYLE=""font-size: 10pt"">")
        lines.Add("Remarks:")
        lines.Add("</FONT></FONT>")
        lines.Add("")

        lines.Add("<UL>")
        For Each r As GH_HtmlRemark In m_remarks
          ' Palette values are mapped to hex through HtmlPaletteTag, with the background on the
          ' paragraph and the foreground on the font tag, so red text on white gives background
          ' #ffffff and colour #cc0000.
          lines.Add(String.Format("<LI><P STYLE=""background: {0}""><FONT COLOR=""{1}""><FONT SIZE=3 STYLE=""font-size: 10pt"">", HtmlPaletteTag(r.m_backcolour), HtmlPaletteTag(r.m_forecolour)))
          lines.Add(ReplaceSpecialCharCodes(r.m_Text))
          lines.Add("<BR></FONT></FONT></P>")
        Next
        lines.Add("</UL>")
        lines.Add("")
      End If

      lines.Add("</BODY>")
      lines.Add("</HTML>")

      Return String.Join(Environment.NewLine, lines.ToArray)
    End Function

    ''' <summary>
    ''' Maps each palette entry to a fixed hex colour. An unknown value raises a trace assertion and
    ''' falls back to black so that rendering can continue.
    ''' </summary>
    Public Shared Function HtmlPaletteTag(ByVal palette As GH_HtmlFormatterPalette) As String
      Select Case palette
        Case GH_HtmlFormatterPalette.Black
          Return "#000000"
        Case GH_HtmlFormatterPalette.White
          Return "#ffffff"
        Case GH_HtmlFormatterPalette.Gray
          Return "#bfbfbf"
        Case GH_HtmlFormatterPalette.Red
          Return "#cc0000"
        Case GH_HtmlFormatterPalette.Green
          Return "#30ba00"
        Case GH_HtmlFormatterPalette.Blue
          Return "#0400ab"
        Case GH_HtmlFormatterPalette.Cyan
          Return "#00ca72"
        Case GH_HtmlFormatterPalette.Magenta
          Return "#ea0062"
        Case GH_HtmlFormatterPalette.Yellow
          Return "#ff8300"
        Case Else
          Tracing.Assert(New Guid("{7C86CC5E-2F9F-4B54-91E9-539AE401F6CD}"), "Unknown GH_HtmlFormatterPalette tag")
          Return "#000000"
      End Select
    End Function
#End Region
  End Class

#End Region

End Namespace
