' Checks once per process for a newer release and, if one exists, shows a tray notification that
' offers the download. BeginVersionCheck starts a below-normal background thread that downloads a
' small archive, stores its version, url and exe entries in shared fields and compares the version
' with the running one. When it is newer, the thread uses Invoke to build the NotifyIcon on the
' owner form's thread, and clicks on the icon or its menu open m_url or the version history. Each
' stage swallows its exceptions, so a failure simply produces no notification.
Imports System
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.Security.Permissions

Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports System.Net
Imports GH_IO.Types

Namespace Grasshopper.Plugin
  Friend Class GH_VersionUpdater

#Region "Members"
    Private m_owner As Form

    ''' <summary>
    ''' Written by the worker thread before Invoke is called, then read by the notification
    ''' handlers.
    ''' </summary>
    Private Shared m_version, m_url, m_exe As String
    Private Shared m_icon As NotifyIcon
    ''' <summary>
    ''' Shared by all instances and never reset, so only the first BeginVersionCheck call in the
    ''' process does anything, even if starting the thread fails.
    ''' </summary>
    Private Shared m_started As Boolean = False
#End Region

#Region "Constructor"
    Friend Sub New(ByVal owner As Form)
      If (owner Is Nothing) Then Throw New ArgumentNullException("owner")
      m_owner = owner
    End Sub
#End Region

#Region "Methods"
    Friend Shared ReadOnly Property UpdateVersionURL As Uri
      Get
        Return New Uri("http://download.example/grasshopper/1.0/docs/en/gh_update.txt")
      End Get
    End Property

    Friend Shared ReadOnly Property VersionHistoryURL As Uri
      Get
        Return New Uri("http://download.example/grasshopper/1.0/docs/en/gh_update_history.txt")
      End Get
    End Property

    Friend Sub BeginVersionCheck()
      If (m_started) Then Exit Sub
      m_started = True
      Try
        Dim t As New Threading.Thread(AddressOf BeginVersionCheck_Threaded)
        t.IsBackground = True
        t.Priority = Threading.ThreadPriority.BelowNormal
        t.Start()
      Catch ex As Exception
      End Try
    End Sub
    Private Sub BeginVersionCheck_Threaded()
      Try
        Dim dta As Byte()
        Using wc As New WebClient()
          dta = wc.DownloadData(UpdateVersionURL)
        End Using

        ' A missing or empty download ends the check without a notification.
        If (dta Is Nothing) Then Exit Sub
        If (dta.Length = 0) Then Exit Sub

        Dim encoding As Encoding = System.Text.Encoding.UTF8
        Dim xml As String = encoding.GetString(dta)
        xml = xml.Normalize()

        Dim arc As New GH_Archive
        arc.Deserialize_Xml(xml)

        Dim node As GH_Chunk = arc.GetRootNode
        Dim versn As GH_Version = node.GetVersion("version")
        m_version = versn.ToString
        m_url = node.GetString("url")
        m_exe = node.GetString("exe")

        ' Only a strictly newer version notifies, but the shared fields are filled either way.
        If (versn > Versioning.Version) Then
          ' New version is available.
          Dim updn As New UpdateNotificationDelegate(AddressOf DisplayUpdateNotification)
          ' Invoke runs the notification on the thread that owns the owner form and blocks this
          ' worker until it returns.
          m_owner.Invoke(updn)
        End If

      Catch ex As Exception
      End Try
    End Sub

    Private Shared Sub DisplayUpdateNotification()
      Try
        ' The icon is built only once; while one exists, further calls show nothing new.
        If (m_icon Is Nothing) Then
          m_icon = New NotifyIcon
          AddHandler m_icon.BalloonTipClicked, AddressOf UpdateIconBalloonClicked
          AddHandler m_icon.MouseClick, AddressOf UpdateIconClicked
          m_icon.BalloonTipIcon = ToolTipIcon.Info
          m_icon.BalloonTipTitle = "New Grasshopper Version"
          m_icon.BalloonTipText = String.Format("Version {0} of Grasshopper is available for download", m_version)
          m_icon.Text = "Click to download Grasshopper " & m_version

          Dim menu As New ContextMenu()
          menu.MenuItems.Add("Download " & m_version, AddressOf NotifyMenu_Download)
          menu.MenuItems.Add("Version History", AddressOf NotifyMenu_VersionHistory)
          m_icon.ContextMenu = menu
          m_icon.Icon = New Icon(Folders.PluginFolder & "Icons\GH_VersionUpdate.ico")

          m_icon.Visible = True
          m_icon.ShowBalloonTip(2000)
        End If
      Catch ex As Exception
      End Try
    End Sub
    Private Shared Sub UpdateIconBalloonClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' A balloon click with the right button held is ignored; any other balloon click acts like
      ' Download.
      If (Control.MouseButtons = MouseButtons.Right) Then Exit Sub
      NotifyMenu_Download(sender, e)
    End Sub
    Private Shared Sub UpdateIconClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
      ' Only left clicks download, leaving the right button to the context menu.
      If (e.Button = MouseButtons.Left) Then NotifyMenu_Download(sender, e)
    End Sub
#Disable Warning BC42105, BC42106, BC42353, BC42356
    Private Shared Sub NotifyMenu_Download(ByVal sender As Object, ByVal e As EventArgs)
      If (m_icon Is Nothing) Then Exit Sub
      Try
        Dim target As Uri = Nothing
        ' m_url is opened only if it is an absolute http or https URI, and the icon is removed
        ' either way unless Process.Start throws.
        If (Uri.TryCreate(m_url, UriKind.Absolute, target) AndAlso _
            (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps)) Then
          Diagnostics.Process.Start(target.AbsoluteUri)
        End If
        DestroyUpdateNotification()
      Catch ex As Exception
      End Try
    End Sub
    Private Shared Sub NotifyMenu_Install(ByVal sender As Object, ByVal e As EventArgs)
      If (m_icon Is Nothing) Then Exit Sub
      Try
        DestroyUpdateNotification()
      Catch ex As Exception
      End Try
    End Sub
#Enable Warning BC42105, BC42106, BC42353, BC42356
    ''' <summary>
    ''' Shows the history form without blocking, owned by the document editor, and leaves the icon
    ''' in place.
    ''' </summary>
    Private Shared Sub NotifyMenu_VersionHistory(ByVal sender As Object, ByVal e As EventArgs)
      Dim form As New GUI.GH_VersionHistoryForm
      GUI.GH_WindowsFormUtil.CenterFormOnScreen(form, True)
      form.Show(Instances.DocumentEditor)
    End Sub


    ''' <summary>
    ''' Handlers are detached before Dispose, and m_icon is reset so a later notification can build
    ''' a new icon; m_started is not reset.
    ''' </summary>
    Friend Shared Sub DestroyUpdateNotification()
      If (Not m_icon Is Nothing) Then
        RemoveHandler m_icon.MouseClick, AddressOf UpdateIconClicked
        RemoveHandler m_icon.BalloonTipClicked, AddressOf UpdateIconBalloonClicked
        m_icon.Visible = False
        m_icon.Dispose()
        m_icon = Nothing
      End If
    End Sub

#End Region

    Private Delegate Sub UpdateNotificationDelegate()

  End Class
End Namespace
