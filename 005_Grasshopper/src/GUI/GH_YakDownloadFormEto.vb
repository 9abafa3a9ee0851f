' Runs a modal package-restore dialog: when it loads, each missing item is looked up on the
' configured package sources, then downloaded and installed. Installed plug-in files are loaded
' into the component server, and progress goes to a read-only text area. The constructor builds
' the package client from the settings, and `DownloadPackages` then drives the search, version
' check, download and install for each item in turn. `PackageInstalledHandler` is attached only
' for the length of that loop. Closing the dialog sets `Cancelled`, which silences package errors
' but does not stop the loop.
Imports System.IO
Imports Yak
Imports Rhino
Imports Rhino.Runtime
Imports Rhino.UI
Imports System.ComponentModel
Imports Grasshopper.Kernel

Imports Eto.Drawing
Imports Eto.Forms

Namespace Grasshopper.GUI
  Public NotInheritable Class GH_YakDownloadFormEto
    Inherits Dialog

#Region "Components"
    Private _button As Eto.Forms.Button
    Private _output As Eto.Forms.TextArea
    Private _helpLink As LinkButton
#End Region

#Region "Properties"
    Public NotInheritable Class MissingObjectItem
      Public Property Id As Guid
      Public Property Name As String
      Private _version As String
      Public Property Version As String
        Get
          Return _version
        End Get
        Set(value As String)
          ' Empty versions are stored as Nothing, so the download loop treats them like an
          ' unspecified version and installs the latest package.
          If String.IsNullOrEmpty(value) Then _version = Nothing Else _version = value
        End Set
      End Property
    End Class
#End Region

#Region "Members"

    Private ReadOnly _items() As MissingObjectItem
    Private _yak As YakClient

#End Region

#Region "Constructors"

    Public Sub New(items As IEnumerable(Of MissingObjectItem))
      InitializeComponent()

      ' This is Nothing when no sources are configured, and `DownloadPackages` checks for that
      ' before it does anything else.
      _yak = CreateYakClient()
      Me._items = items.ToArray()
    End Sub

    Private Sub InitializeComponent()
      Title = "Package Restore"
      ClientSize = New Eto.Drawing.Size(400, 350)

      _output = New Eto.Forms.TextArea() With {
        .ReadOnly = True
      }

      _button = New Eto.Forms.Button With {.Text = "Cancel"}
      AddHandler _button.Click, Sub() Close()

      Dim label = New Eto.Forms.Label() With {
        .Text = "Trying to download and install missing plug-ins…",
        .TextAlignment = Eto.Forms.TextAlignment.Left
      }

      Dim helpUrl As String = "http://developer.rhino3d.com/guides/yak/package-restore-in-grasshopper/"

      _helpLink = New LinkButton() With {
        .Text = "Find out more…",
        .Command = New Eto.Forms.Command(Function(s, e) Process.Start(New ProcessStartInfo(helpUrl) With {
          .UseShellExecute = True
        }))
      }

      Dim layout = New StackLayout() With {
        .HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch,
        .VerticalContentAlignment = Eto.Forms.VerticalAlignment.Stretch,
        .Orientation = Eto.Forms.Orientation.Vertical,
        .Spacing = 5,
        .Padding = New Eto.Drawing.Padding(10)
      }
      With layout
        .Items.Add(New StackLayoutItem(label, False))
        .Items.Add(New StackLayoutItem(_helpLink, False))
        .Items.Add(New StackLayoutItem(_output, True))
        .Items.Add(New StackLayoutItem(_button, False))
      End With
      Content = layout
    End Sub

#End Region

    ''' <summary>
    ''' The async Sub is not awaited, so the dialog finishes loading while downloads continue and
    ''' fill the output area.
    ''' </summary>
    Private Sub GH_YakDownloadFormEto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      DownloadPackages()
    End Sub

    Private Sub Write(text As String)
      _output.Append(text, True)
    End Sub

    Private Sub WriteLine(line As String)
      _output.Append(line & Environment.NewLine, True)
    End Sub

    ''' <summary>
    ''' Counts that fit no special case fall through to the last line: target 3 with succeeded 1
    ''' gives "Successfully installed 1 of 3 missing plug-ins", and target 2 with succeeded 1 gives
    ''' "1 of 2".
    ''' </summary>
    Private Function FormatConclusion(target As Integer, succeeded As Integer) As String
      If target = 1 Then
        If succeeded = 0 Then Return "Failed to install the missing plug-in."
        If succeeded = 1 Then Return "Successfully installed the missing plug-in."
      ElseIf target = 2 Then
        If succeeded = 0 Then Return "Failed to install both missing plug-ins."
        If succeeded = 2 Then Return "Successfully installed both missing plug-ins."
      Else
        If succeeded = 0 Then Return $"Failed to install all {target} missing plug-ins."
        If succeeded = target Then Return $"Successfully installed all {target} missing plug-ins."
      End If

      Return $"Successfully installed {succeeded} of {target} missing plug-ins."
    End Function

    Private Sub PackageInstalledHandler(sender As Object, e As PackageInstalledEventArgs)
      ' Updates are ignored. For fresh installs, .rhp files are loaded before .gha files from the
      ' install folder, and the ribbon is rebuilt only if an editor exists.
      If e.IsUpdate Then Return
      Dim name = e.Name
      Dim path = e.Path
      For Each file In Directory.EnumerateFiles(path, "*.rhp")
        Dim external_file = New GH_ExternalFile(file)
        Instances.ComponentServer.LoadExternalFile(external_file, False)
      Next

      For Each file In Directory.EnumerateFiles(path, "*.gha")
        Dim external_file = New GH_ExternalFile(file)
        Instances.ComponentServer.LoadExternalFile(external_file, False)
      Next


      Dim doc = Instances.DocumentEditor
      If doc IsNot Nothing Then
        doc.Ribbon.PopulateRibbon()
      End If
    End Sub

    Private Cancelled As Boolean = False

    ''' <summary>
    ''' The download loop keeps running after closing; the flag only hides package error messages.
    ''' </summary>
    Private Sub SetCancelledOnClosing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
      Cancelled = True
    End Sub

    ''' <summary>
    ''' Creates the YakClient or null if no sources are configured
    ''' </summary>
    Private Function CreateYakClient() As YakClient
      Dim product = New ProductHeaderValue("grasshopper_package_restore")
      Dim sources = ApplicationSettings.PackageManagerSettings.Sources
      ' A blank setting yields Nothing. Otherwise each semicolon-separated entry becomes one
      ' repository.
      If String.IsNullOrWhiteSpace(sources) Then Return Nothing
      Dim splitted = sources.Split(";"c)
      Dim repositories = New List(Of IPackageRepository)()
      For Each source In splitted
        repositories.Add(PackageRepositoryFactory.Create(source, product))
      Next
      Dim folder = HostUtils.AutoInstallPlugInFolder(True)
      Return New YakClient(repositories.ToArray()) With {
        .PackageFolder = folder
      }
    End Function

    Private Async Sub DownloadPackages()
      If (_yak Is Nothing) Then
        WriteLine("No package sources configured!")
        _button.Text = "Close"
        _button.Enabled = True
        Return
      End If

      AddHandler _yak.PackageInstalled, AddressOf PackageInstalledHandler

      Dim progress = New Progress(Of String)(AddressOf WriteLine)

      ' `errors` counts every item that failed, whether from a package error or an unexpected one.
      ' The summary then derives the success count from it.
      Dim errors = 0
      For Each item In _items
        Dim name = item.Name
        Try
          ' Find the name and latest version for the plug-in or object
          Dim packages = Await _yak.Search($"guid:{item.Id}")
          If (packages.Length > 0) Then
            name = packages(0).Name
          End If
        Catch
        End Try

        Dim version As String = Nothing
        ' The document's version is used only if that exact version exists. Otherwise
        ' `Package.Get` supplies the latest version and may replace the name.
        If Await CheckExactVersionExists(name, item.Version) Then
          ' obtain the version explicitly specified in the document
          version = item.Version
        End If

        Try
          If String.IsNullOrEmpty(version) Then
            Dim package = Await _yak.Package.Get(name)
            name = package.Name
            version = package.Version
          End If

          WriteLine($"Downloading {name} ({version})...")
          Dim file = Await _yak.Version.Download(name, version)
          WriteLine($"Downloaded {name} ({version})")

          WriteLine($"Installing {name} ({version})...")
          _yak.Install(file)
          WriteLine($"Successfully installed {name} ({version})")

          System.IO.File.Delete(file)
        Catch ex As YakException
          errors += 1
          If (Not Cancelled) Then
            WriteLine(ex.Message)
          End If
        Catch ex As Exception
          errors += 1
          WriteLine("The package manager encountered an unexpected error")
          WriteLine(ex.Message)
          HostUtils.ExceptionReport(ex)
        End Try
      Next

      ' For example, 4 items with 1 error gives "Successfully installed 3 of 4 missing plug-ins"
      ' plus the extra hint lines.
      Dim succeeded = _items.Count() - errors
      WriteLine(String.Empty)
      WriteLine(FormatConclusion(_items.Count(), succeeded))
      If errors > 0 Then
        WriteLine(String.Empty)
        WriteLine("Not all plug-ins were found on the package server.")
        WriteLine(String.Empty)
        WriteLine("The missing plug-in(s) may be available at https://www.food4rhino.com.")
      End If

      ' Detaching the handler here matches the attach above; the early return never attaches it.
      RemoveHandler _yak.PackageInstalled, AddressOf PackageInstalledHandler

      _button.Text = "Close"
      _button.Enabled = True
    End Sub

    Private Async Function CheckExactVersionExists(name As String, number As String) As Task(Of Boolean)
      Try
        ' Any exception, including a Nothing version number rejected by the client, counts as the
        ' version not existing.
        Dim version = Await _yak.Version.Get(name, number)
        Return version IsNot Nothing
      Catch
        Return False
      End Try
    End Function

  End Class
End Namespace
