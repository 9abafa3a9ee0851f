' Builds the recent-files browser as a stack of span panels, running from the last hour back to
' the earliest representable date, each filled with labels for files dated in its range.
' SetupTimeline runs CreatePanels before PopulatePanels because records are sorted into existing
' panels, then sizes each panel to its content. Clicking a label raises MRU_BrowserFilePicked with
' that label's path.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.MRU
Public Class GH_MRU_TimeLine

  Private m_span_panels As New List(Of GH_MRU_SpanPanel)

  Public Sub New()
    MyBase.New()
    Me.InitializeComponent()
  End Sub

  Public Event MRU_BrowserFilePicked(ByVal sender As GH_MRU_TimeLine, ByVal path As String)

  Public Sub SetupTimeline()
    CreatePanels()
    PopulatePanels()

    For Each pnl As GH_MRU_SpanPanel In m_span_panels
      pnl.ContentResize()
    Next

  End Sub

  ''' <summary>
  ''' Example at 10:30 on a Wednesday: "Just now" covers 9:30 to 10:30 and "Today" covers midnight
  ''' to 9:30. Tuesday and Monday get one day each, "Last week" the seven days before Monday, and
  ''' "This month" runs from the first of that Monday's month. Six earlier months follow, then
  ''' everything before them. Before 3 am there is no "Just now" panel.
  ''' </summary>
  Private Sub CreatePanels()
    m_span_panels.Clear()
    Dim last_panel As GH_MRU_SpanPanel = Nothing
    Dim span_start As Date = Date.Today
    Dim span_end As Date = Date.Now

    If ((span_end - span_start).TotalHours > 3) Then
      span_start = New Date(span_end.Year, span_end.Month, span_end.Day, span_end.Hour - 1, span_end.Minute, 0)
      AddPanel("Just now", span_start, span_end)
      span_end = span_start
      span_start = Date.Today
    End If

    AddPanel("Today", span_start, span_end)
    While span_start.DayOfWeek <> DayOfWeek.Monday
      span_end = span_start
      span_start = span_start - New TimeSpan(24, 0, 0)
      AddPanel(String.Format("{0}", span_start.DayOfWeek), span_start, span_end)
    End While

    span_end = span_start
    span_start = span_start - New TimeSpan(7, 0, 0, 0)
    AddPanel("Last week", span_start, span_end)

    span_end = span_start
    span_start = New DateTime(span_start.Year, span_start.Month, 1)
    AddPanel("This month", span_start, span_end)

    For i As Integer = 1 To 6
      span_end = span_start
      If (span_start.Month <= 1) Then
        span_start = New DateTime(span_start.Year - 1, 12, 1)
      Else
        span_start = New DateTime(span_start.Year, span_start.Month - 1, 1)
      End If
      AddPanel(span_start.ToString("MMMM"), span_start, span_end)
    Next

    ' New Date() is DateTime.MinValue, so this last span catches every older record.
    AddPanel("Time immemorial", New Date(), span_start)

    Me.Controls.Clear()
    For Each pnl As GH_MRU_SpanPanel In m_span_panels
      Me.Controls.Add(pnl)
      ' Each panel is placed at child index 0, which reverses the order, and docked controls lay
      ' out from the back of the z-order, so the first-created, most recent span ends up on top.
      Me.Controls.SetChildIndex(pnl, 0)
    Next

  End Sub

  Private Function AddPanel(ByVal tag As String, ByVal t0 As Date, ByVal t1 As Date) As Boolean
    ' Zero-length spans are skipped, for example "Today" at exactly midnight or "This month" when
    ' the previous span already starts on the first.
    If (t1 <= t0) Then
      Return False
    End If

    Dim p As New GH_MRU_SpanPanel
    p.SpanStart = t0
    p.SpanEnd = t1
    p.SpanTag = tag
    p.Dock = DockStyle.Top

    If (m_span_panels.Count Mod 2 = 0) Then
      p.BackColor = Color.FromArgb(250, 250, 250)
    Else
      p.BackColor = Color.FromArgb(240, 240, 240)
    End If

    m_span_panels.Add(p)
    Return True
  End Function

  Private Sub PopulatePanels()
    Dim records As IList(Of GH_MRU_Entry) = GH_InstanceServer.MRUServer.Records
    If (records Is Nothing) Then
      Return
    End If
    If (records.Count = 0) Then
      Return
    End If

    For i As Integer = 0 To records.Count - 1
      Dim d As Date = records(i).FileDate
      Dim path As String = records(i).FilePath

      If String.IsNullOrEmpty(path) Then
        Continue For
      End If

      Dim ctrl As New GH_MRU_Label
      ctrl.Dock = DockStyle.Top
      ctrl.SetFilePathAndDate(path, d)
      ctrl.Font = Me.Font
      AddHandler ctrl.MouseClick, AddressOf Label_MouseClick

      ' Panels are tested newest first, so a boundary date goes to the more recent span; a record
      ' dated after the current time matches no panel and its label is never shown.
      For Each pnl As GH_MRU_SpanPanel In m_span_panels
        If (pnl.ContainsDate(d)) Then
          pnl.Controls.Add(ctrl)
          Exit For
        End If
      Next

    Next
  End Sub

  Private Sub Label_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Try
      ' Exceptions thrown by subscribers are caught and reported to the user here.
      RaiseEvent MRU_BrowserFilePicked(Me, CType(sender, GH_MRU_Label).FilePath)
    Catch ex As Exception
      MessageBox.Show(Me, ex.Message, "Recent files", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

End Class
End Namespace
