' Shows the version history as an HTML page in a browser control. On load, the history lines come
' from Versioning.VersionHistoryData into m_history. CreateProperContents then renders a title,
' one section per "Version" line and a bullet list under each section. If there is no data,
' CreateMissingContents renders a message page instead. The copy button puts m_history on the
' clipboard, joined by newlines, after the rendering has already trimmed those lines and removed
' their markers in place.
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.GUI
Public Class GH_VersionHistoryForm

  Public Sub New()
    InitializeComponent()
  End Sub

  Private Sub GH_VersionUpdateForm_Load(sender As Object, e As EventArgs) Handles Me.Load

    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

    panelContent.BorderStyle = BorderStyle.FixedSingle
    m_history = Versioning.VersionHistoryData()
    CreateProperContents()
  End Sub

  ''' <summary>
  ''' The rendering edits these lines in place, so they are trimmed and have no bullet markers when
  ''' they are later copied.
  ''' </summary>
  Private m_history As String()

  Private Delegate Sub UpdateHistoryDelegate()

  Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
    Close()
  End Sub

  Private Sub CopyHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyHistory.Click
    ' Any clipboard exception is caught and ignored, so a failed copy shows no message.
    Try
      System.Windows.Forms.Clipboard.SetText(String.Join(Environment.NewLine, m_history))
    Catch ex As Exception

    End Try
  End Sub

  Private Sub CreateProperContents()
    ' A null or empty array produces the message page instead of an empty history.
    If m_history Is Nothing OrElse m_history.Length = 0 Then
      CreateMissingContents()
      Return
    End If

    For j As Integer = 0 To m_history.Length - 1
      m_history(j) = m_history(j).Trim()
    Next

    Dim html As New GH_HtmlWriter
    Dim css As New GH_CssConstants
    html.Title = "Grasshopper Version History"

    'Chapter
    html.WriteDivStart(css.BlockChapter, css.TextChapter)
    html.WriteText("Grasshopper Version History")
    html.WriteDivEnd()

    ' A single index is shared by both loops and incremented before each use. The outer loop skips
    ' blank lines, lines starting with "#" and any line that does not start with "Version", until
    ' it reaches a section header.
    Dim i As Integer = -1
    Do While i < m_history.Count - 1
      i += 1

      If m_history(i) Is Nothing Then Continue Do
      If m_history(i).Length = 0 Then Continue Do
      If m_history(i).StartsWith("#") Then Continue Do
      If Not m_history(i).StartsWith("Version") Then Continue Do

      'Section
      html.WriteDivStart(css.BlockSection, css.TextSection)
      html.WriteText(m_history(i))
      html.WriteDivEnd()

      Dim css_wrapper As New GH_CssStyle(".gh_versionhistory_list")
      css_wrapper.AddProperty("margin", "0 0 0 10px")
      css_wrapper.AddProperty("padding", "0")
      css_wrapper.AddProperty("border", "none")

      html.WriteDivStart(css_wrapper)
      html.WriteUnorderedListStart(css.Text)

      Do While i < m_history.Count - 1
        i += 1

        If m_history(i) Is Nothing Then Continue Do
        If m_history(i).Length = 0 Then Continue Do
        If m_history(i).StartsWith("#") Then Continue Do
        ' Stepping back one line lets the outer loop read this header next. For example, the lines
        ' "Version 1", "● a", "Version 2" give i=0 as a header, i=1 as a bullet, then i=2 is
        ' stepped back to 1, and the outer loop takes i=2 as the next header.
        If m_history(i).StartsWith("Version") Then
          i -= 1
          Exit Do
        End If

        If m_history(i).StartsWith("●") Then
          'Bullet List
          m_history(i) = m_history(i).Replace("●", String.Empty)
          html.WriteListItemStart()
          html.WriteText(m_history(i))
          html.WriteListItemEnd()
        ElseIf m_history(i).StartsWith("○") Then
          'Sub-Bullet List.
          m_history(i) = m_history(i).Replace("○", String.Empty)
          html.WriteListItemStart()
          html.WriteText(m_history(i), GH_HtmlTextProperties.Emphasis)
          html.WriteListItemEnd()
        ElseIf m_history(i).StartsWith("‼") Then
          ' Marked lines are written as bold red text through a style built for each line.
          Dim exclamation As New GH_CssStyle(".gh_versionhistory_exclamation")
          exclamation.AddProperty("font-weight", "bold")
          exclamation.AddProperty("color", "rgb(200,0,0)")
          m_history(i) = m_history(i).Replace("‼", String.Empty)
          html.WriteListItemStart()
          html.WriteText(m_history(i), exclamation)
          html.WriteListItemEnd()
        Else
          ' A line without a marker is written as a plain list item.
          html.WriteListItem(m_history(i))
        End If
      Loop

      html.WriteListEnd()
      html.WriteDivEnd()
      html.WriteBlankSpace(2)
    Loop

    VersionBrowser.Navigate("about:blank")
    If VersionBrowser.Document IsNot Nothing Then
      VersionBrowser.Document.Write(String.Empty)
    End If
    VersionBrowser.DocumentText = html.ComposeHTMLDocument(css.Default)
  End Sub

  Private Sub CreateMissingContents()
    'If no version history data could be found, create an error message.
    Dim html As New GH_HtmlWriter
    Dim css As New GH_CssConstants
    html.Title = "Grasshopper Version History"

    html.WriteDivStart(css.BlockChapter, css.TextChapter)
    html.WriteText("Grasshopper Version History")
    html.WriteDivEnd()

    html.WriteDivStart(css.BlockSection, css.TextSection)
    html.WriteText("We're sorry but Grasshopper hasn't yet acquired the version history data. This could be because you're not connected to the internet, or it could be that the download is still in progress.")
    html.WriteDivEnd()

    VersionBrowser.Navigate("about:blank")
    If VersionBrowser.Document IsNot Nothing Then
      VersionBrowser.Document.Write(String.Empty)
    End If
    VersionBrowser.DocumentText = html.ComposeHTMLDocument(css.Default)
  End Sub
End Class
End Namespace
