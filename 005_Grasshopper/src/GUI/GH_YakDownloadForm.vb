' Installs a list of packages through a YakClient and logs progress and errors into a text box.
' The form's Load handler starts DownloadPackages, an Async Sub, which installs each item by name
' and version. When the server answers 404, it searches by the item's Id and installs the single
' match. Closing the form only sets Cancelled, which keeps later error messages out of the box
' while the loop keeps running. A summary follows, and the button is turned into a Close button
' that returns OK.
Imports Yak
Imports Yak.Framework
Namespace Grasshopper.GUI
Public Class GH_YakDownloadForm

  Public Class Item
    Public Property Name As String
    Private _version As String
    Public Property Version As String
      Get
        Return _version
      End Get
      Set(value As String)
        ' An empty version is stored as Nothing, so Install gets Nothing rather than an empty
        ' string, and the "Couldn't find" message prints nothing after the name.
        If String.IsNullOrEmpty(value) Then
          _version = Nothing
        Else
          _version = value
        End If
      End Set
    End Property
    Public Property Id As Guid
  End Class

  Sub New(items As IEnumerable(Of Item))
    InitializeComponent()
    ' Copied into an array once, so the loop and both Count calls see the same items.
    Me.items = items.ToArray
  End Sub

  Dim items As Item()

  Private Sub GH_YakDownloadFormWinForms_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    DownloadPackages()
  End Sub

  Dim Cancelled As Boolean = False

  Private Sub SetCancelledOnClosing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
    Me.Cancelled = True
    ' NOTE: closing is not cancelled, because the async method can't be cancelled. (This caused potential exceptions when rhino quit)
    ' if the cross platform version ever goes closed, the UI functionality needs to be split into a separate presenter object.
  End Sub


  Private Sub LinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel.LinkClicked
    Diagnostics.Process.Start("http://developer.example/guides/yak/package-restore-in-grasshopper/")
  End Sub

  Private Async Sub DownloadPackages()

    Dim client As New YakClient
    client.PackageFolder = Rhino.Runtime.HostUtils.AutoInstallPlugInFolder(True)
    ' Created on the UI thread, so the Progress callback posts each message back to that thread
    ' before appending it.
    Dim progress As New Progress(Of String)(Sub(x) TextBox.AppendText(x & Environment.NewLine))
    Me.TextBox.ScrollToCaret()

    ' Counts every failed item, not only missing ones: with 5 items, one 404 without a search hit
    ' and one other error, the summary reads 3 of 5.
    Dim notfound As Integer = 0
    For Each item In Me.items
      ' The fallback runs after the Try block because Visual Basic does not allow Await inside a
      ' Catch.
      Dim tryGuid As Boolean = False
      Try
        Await client.Install(item.Name, item.Version, progress)
      Catch ex As ApiException
        If ex.StatusCode = 404 Then
          tryGuid = True
        Else
          notfound += 1
          If Not Me.Cancelled Then
            Me.TextBox.AppendText(ex.Message & Environment.NewLine)
            Me.TextBox.ScrollToCaret()
          End If
        End If
      End Try

      If tryGuid Then
        Try
        Dim project = Await client.Search("guid:" & item.Id.ToString)
        ' Only exactly one search hit is installed; zero or several hits count as not found.
        If project.Length = 1 Then
          Await client.Install(project(0).Name, project(0).Version, progress)
        Else
          notfound += 1
          Me.TextBox.AppendText(String.Format("Couldn't find {0} ({1})", item.Name, If(item.Version, "")) & Environment.NewLine)
          Me.TextBox.ScrollToCaret()
        End If
        Catch ex As Exception
          notfound += 1
          If Not Me.Cancelled Then
            Me.TextBox.AppendText(ex.Message & Environment.NewLine)
            Me.TextBox.ScrollToCaret()
          End If
        End Try
      End If
    Next

    Dim foundCount = Me.items.Count - notfound

    Me.TextBox.AppendText(Environment.NewLine & String.Format("Successfully installed {0} of {1} packages.", foundCount, Me.items.Count) & Environment.NewLine)

    If foundCount > 0 Then
      Me.TextBox.AppendText(Environment.NewLine & "Restart Rhino to load your new plug-ins!" & Environment.NewLine)
    End If

    If notfound > 0 Then
      Me.TextBox.AppendText(Environment.NewLine & "Not all plug-ins were found on the package server." & Environment.NewLine)
      Me.TextBox.AppendText(Environment.NewLine & "Developers, please visit https://forum.example/c/yak to find out how to add your plug-in to the package manager." & Environment.NewLine)
    End If

    Me.TextBox.ScrollToCaret()
    Me.Button.Text = "Close"
    ' Gives the button a dialog result, so clicking it closes the form with OK instead of
    ' cancelling.
    Me.Button.DialogResult = System.Windows.Forms.DialogResult.OK

  End Sub


End Class
End Namespace
